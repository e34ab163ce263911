using System;
using System.Collections.Generic;
using System.IO;
using CLDBCommon;

/// <summary>
/// Pictures (ES_CasePic) and links (ES_CaseLink) of cases, stored in the server database by their
/// number, and their copies in a case's local tables case_pic / case_link (keyed by kk).
/// Deletions made while a batch is open (BeginBatch) wait for ApplyDelete; EndBatch closes the batch and
/// ClearBatch drops it.
/// </summary>
public partial class ESCasePic : BOSet
{
    private bool inBatch;
    private readonly List<string> delRcIds = new List<string>();
    private readonly List<ESRtField> delFlds = new List<ESRtField>();
    private IDBAccessor localDba;

    public ESCasePic()
    {
        Init_();
    }

    protected override void Init_()
    {
        this.SetMainTable("ES_CasePic", "", "", "", "", "");
    }

    private static string table(CESEnum_PicOrLink type)
    {
        return type == CESEnum_PicOrLink.eLink ? "ES_CaseLink" : "ES_CasePic";
    }

    private IDBAccessor local()
    {
        if (localDba == null) localDba = DBHelper.CreateDba2Local(m_sLocalDbKey, "");
        return localDba;
    }

    /// <summary>Opens a batch; false when one is open already.</summary>
    public bool BeginBatch()
    {
        if (inBatch) return false;
        inBatch = true;
        delRcIds.Clear();
        delFlds.Clear();
        return true;
    }

    /// <summary>Deletes the pictures and links of the cases (of one kind unless none), at once when immediate or no batch is open.</summary>
    public void AddDelCases(string rcIds, bool immediate = false, string rtId = "", CESEnum_PicOrLink which = CESEnum_PicOrLink.none)
    {
        if (string.IsNullOrEmpty(rcIds)) return;
        foreach (CESEnum_PicOrLink t in new[] { CESEnum_PicOrLink.ePic, CESEnum_PicOrLink.eLink })
        {
            if (which != CESEnum_PicOrLink.none && which != t) continue;
            if (immediate || !inBatch) deleteRows(t, "RcId", rcIds);
            else delRcIds.Add((int)t + "|" + rcIds);
        }
    }

    /// <summary>Deletes the pictures and links stored for a field of every case.</summary>
    public void AddDelCases(ESRtField f, bool immediate)
    {
        if (immediate || !inBatch) deleteField(f);
        else delFlds.Add(f);
    }

    /// <summary>Runs the deletions the open batch has collected.</summary>
    public void ApplyDelete()
    {
        foreach (string d in delRcIds)
        {
            string[] p = d.Split(new[] { '|' }, 2);
            deleteRows((CESEnum_PicOrLink)int.Parse(p[0]), "RcId", p[1]);
        }
        foreach (ESRtField f in delFlds) deleteField(f);
        delRcIds.Clear();
        delFlds.Clear();
    }

    public void EndBatch()
    {
        inBatch = false;
    }

    public void ClearBatch()
    {
        delRcIds.Clear();
        delFlds.Clear();
        inBatch = false;
    }

    private void deleteField(ESRtField f)
    {
        foreach (CESEnum_PicOrLink t in new[] { CESEnum_PicOrLink.ePic, CESEnum_PicOrLink.eLink })
        {
            cESParams ps = new cESParams();
            ps.SetInt(0, "RtfId", f.Id);
            string sql = "delete from " + table(t) + " where RtfId=?";
            if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
        }
    }

    private void deleteRows(CESEnum_PicOrLink type, string keyFld, string keys)
    {
        cESParams ps = new cESParams();
        string sql = "delete from " + table(type) + " where " + keyFld + " in (" + inList(keys, ps) + ")";
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>
    /// Copies the case's pictures or links into its local table under kk; their files go to
    /// localPath (the kk work folder when empty), a link's file only with getFile.
    /// </summary>
    public void Db2Local_(CESEnum_PicOrLink type, string kk, string rcId, string localPath = "", string rtfIds = "", bool getFile = false,
        bool withFile = false, bool keepOld = false, bool forExport = false)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        string sql = "select * from " + table(type) + " where RcId=?";
        if (!string.IsNullOrEmpty(rtfIds) && rtfIds != "*") sql += " and RtfId in (" + rtfIds.Replace("'", "") + ")";
        copyToLocal(type, kk, sql, ps, string.IsNullOrEmpty(localPath) ? DBHelper.GetKKWkDir(this.m_oConnState, kk) : localPath, getFile);
    }

    /// <summary>
    /// Saves the pictures or links of the case's local table (kk) for the fields (fldIds, "*" for
    /// all) into the server table; an existing case's are replaced unless ifAdd. map gets
    /// name → number of each saved item.
    /// </summary>
    public void CaseSave(CESEnum_PicOrLink type, string kk, string rtId, string rcId, string fldIds, ESRtTables rtts,
        ref Dictionary<string, string> map, bool ifAdd, bool tmp, bool withFile)
    {
        string localTable = type == CESEnum_PicOrLink.eLink ? "case_link" : "case_pic";
        cESParams lp = new cESParams();
        lp.SetText(0, "kk", kk);
        string lsql = "select * from " + localTable + " where kk=?";
        if (fldIds != "*" && !string.IsNullOrEmpty(fldIds)) lsql += " and rtfId in (" + fldIds.Replace("'", "") + ")";
        IESRecordset rs = local().ExecQuery(lsql, lp);
        if (rs == null) ThrowError(local().errDescription);
        if (!ifAdd)
        {
            cESParams dp = new cESParams();
            dp.SetText(0, "RcId", rcId);
            string dsql = "delete from " + table(type) + " where RcId=?";
            if (fldIds != "*" && !string.IsNullOrEmpty(fldIds)) dsql += " and RtfId in (" + fldIds.Replace("'", "") + ")";
            if (!m_oDba.ExecSql(ref dsql, dp)) ThrowError(m_oDba.errDescription);
        }
        using (rs)
        {
            while (!rs.eof)
            {
                string no = rs.get_fieldsText("no");
                string path = rs.get_fieldsText("path");
                cESParams v = new cESParams();
                v.SetText(0, "RcId", rcId);
                v.SetText(1, "No", no);
                v.SetText(2, "RtId", rtId);
                v.SetInt(3, "RtfId", rs.get_fieldsInt("rtfId"));
                v.SetText(4, "Name", rs.get_fieldsText("name"));
                v.SetText(5, "Type", rs.get_fieldsText("type"));
                v.SetInt(6, "Sh", rs.get_fieldsInt("sh"));
                v.SetInt(7, "R", rs.get_fieldsInt("r"));
                v.SetInt(8, "C", rs.get_fieldsInt("c"));
                bool hasFile = withFile && !string.IsNullOrEmpty(path) && File.Exists(path);
                string sql;
                if (type == CESEnum_PicOrLink.eLink)
                {
                    v.SetText(9, "Display", rs.get_fieldsText("display"));
                    v.SetText(10, "FileName", rs.get_fieldsText("fileName"));
                    v.SetInt(11, "Rn", rs.get_fieldsInt("rn"));
                    v.SetInt(12, "Cn", rs.get_fieldsInt("cn"));
                    if (hasFile) v.SetBlob(13, "FileData", path);
                    sql = "insert into ES_CaseLink (RcId,No,RtId,RtfId,Name,Type,Sh,R,C,Display,FileName,Rn,Cn" + (hasFile ? ",FileData" : "") + ") values (?,?,?,?,?,?,?,?,?,?,?,?,?" + (hasFile ? ",?" : "") + ")";
                }
                else
                {
                    v.SetInt(9, "W", rs.get_fieldsInt("w"));
                    v.SetInt(10, "H", rs.get_fieldsInt("h"));
                    if (hasFile) v.SetBlob(11, "Pic", path);
                    sql = "insert into ES_CasePic (RcId,No,RtId,RtfId,Name,Type,Sh,R,C,W,H" + (hasFile ? ",Pic" : "") + ") values (?,?,?,?,?,?,?,?,?,?,?" + (hasFile ? ",?" : "") + ")";
                }
                if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
                if (map != null) map[rs.get_fieldsText("name")] = no;
                rs.MoveNext();
            }
        }
    }

    /// <summary>Copies the pictures or links of case fromRcId to case rcId of template rtId, each under a new number.</summary>
    public void CopyCasePicsOrLinks(string fromRcId, string rcId, string rtId, string sha, CESEnum_PicOrLink kind)
    {
        string t = table(kind);
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", fromRcId);
        IESRecordset rs = m_oDba.ExecQuery("select No from " + t + " where RcId=?", ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        List<string> nos = new List<string>();
        using (rs)
        {
            while (!rs.eof) { nos.Add(rs.get_fieldsText("No")); rs.MoveNext(); }
        }
        foreach (string no in nos) copyRow(kind, no, rcId, rtId, 0);
    }

    /// <summary>Copies the picture or link numbered no into field rtfId of case destRcId of template rtId, under a new number.</summary>
    public void AddOnePicOrLink(string numCase, string destRcId, string rtId, string prompt, CESEnum_PicOrLink kind, string no, int rtfId)
    {
        copyRow(kind, no, destRcId, rtId, rtfId);
    }

    /// <summary>Copies row no of the pictures or links to case rcId of rtId under a new number, into field rtfId unless 0.</summary>
    private void copyRow(CESEnum_PicOrLink kind, string no, string rcId, string rtId, int rtfId)
    {
        string t = table(kind);
        string cols = kind == CESEnum_PicOrLink.eLink ? "Name,Type,Sh,R,C,Display,FileName,Rn,Cn,FileData" : "Name,Type,Sh,R,C,W,H,Pic";
        string newNo = DBHelper.GetSysId_s(m_oDba, kind == CESEnum_PicOrLink.eLink ? CESEnum_SysId.SysIdLinkNo : CESEnum_SysId.SysIdPicNo);
        cESParams v = new cESParams();
        v.SetText(0, "RcId", rcId);
        v.SetText(1, "No", newNo);
        v.SetText(2, "RtId", rtId);
        string fld = "RtfId";
        if (rtfId != 0)
        {
            v.SetInt(3, "RtfId", rtfId);
            fld = "?";
        }
        v.SetText(rtfId != 0 ? 4 : 3, "OldNo", no);
        string sql = "insert into " + t + " (RcId,No,RtId,RtfId," + cols + ") select ?,?,?," + fld + "," + cols + " from " + t + " where No=?";
        if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>
    /// The local files of field rtfId in case kk's local tables (case_pic, case_link): "sheet-row-column" → path, as
    /// the case book's base64 fields look them up.
    /// </summary>
    public Dictionary<string, string> GetLocalFileInfo(string kk, int rtfId)
    {
        Dictionary<string, string> files = new Dictionary<string, string>();
        foreach (string t in new[] { "case_pic", "case_link" })
        {
            cESParams ps = new cESParams();
            ps.SetText(0, "kk", kk);
            ps.SetInt(1, "rtfId", rtfId);
            IESRecordset rs = local().ExecQuery("select sh,r,c,path from " + t + " where kk=? and rtfId=?", ps);
            if (rs == null) ThrowError(local().errDescription);
            using (rs)
            {
                for (; !rs.eof; rs.MoveNext())
                    files[rs.get_fieldsInt("sh") + "-" + rs.get_fieldsInt("r") + "-" + rs.get_fieldsInt("c")] = rs.get_fieldsText("path");
            }
        }
        return files;
    }

    /// <summary>
    /// Writes the numbered pictures into picPath, one file each named after its number; returns
    /// number (or name unless byNo) → file path. Numbers with no picture are left out.
    /// </summary>
    public Dictionary<string, string> GetPicsToLocal(string nos, string picPath, bool byNo = true)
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
    /// Writes the files of the numbered links into path, under their file name (or the one
    /// fileNames gives for the number); returns number → file path.
    /// </summary>
    public Dictionary<string, string> GetLinksToLocal(string nos, string path, Dictionary<string, string> fileNames = null)
    {
        Dictionary<string, string> r = new Dictionary<string, string>();
        if (string.IsNullOrEmpty(nos)) return r;
        Directory.CreateDirectory(path);
        cESParams ps = new cESParams();
        IESRecordset rs = m_oDba.ExecQuery("select No,FileName,FileData from ES_CaseLink where No in (" + inList(nos, ps) + ")", ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        using (rs)
        {
            while (!rs.eof)
            {
                string no = rs.get_fieldsText("No");
                string name = fileNames != null && fileNames.ContainsKey(no) ? fileNames[no] : rs.get_fieldsText("FileName");
                string file = Path.Combine(path, string.IsNullOrEmpty(name) ? no : name);
                bool isNull = false;
                if (rs.ReadBlobToFile("FileData", file, ref isNull) && !isNull) r[no] = file;
                rs.MoveNext();
            }
        }
        return r;
    }

    /// <summary>The file names of the numbered pictures (ES_CasePic, by name or number.type) or links (ES_CaseLink); number → name.</summary>
    public Dictionary<string, string> GetPicLinkFileName(CESEnum_PicOrLink type, string nos)
    {
        Dictionary<string, string> r = new Dictionary<string, string>();
        if (string.IsNullOrEmpty(nos)) return r;
        cESParams ps = new cESParams();
        bool pic = type == CESEnum_PicOrLink.ePic;
        string sql = pic ? "select No,Name,Type from ES_CasePic where No in (" + inList(nos, ps) + ")"
            : "select No,FileName as Name from ES_CaseLink where No in (" + inList(nos, ps) + ")";
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        using (rs)
        {
            while (!rs.eof)
            {
                string no = rs.get_fieldsText("No"), name = rs.get_fieldsText("Name");
                r[no] = string.IsNullOrEmpty(name) ? (pic ? no + "." + rs.get_fieldsText("Type") : no) : name;
                rs.MoveNext();
            }
        }
        return r;
    }

    /// <summary>The web site's file links: the cases that hold the picture or link numbered no.</summary>
    public List<string> GetRcIdsByNo(CESEnum_PicOrLink type, string no)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "No", no);
        IESRecordset rs = m_oDba.ExecQuery("select RcId from " + table(type) + " where No=?", ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        var rcIds = new List<string>();
        using (rs)
        {
            while (!rs.eof) { rcIds.Add(rs.get_fieldsText(0)); rs.MoveNext(); }
        }
        return rcIds;
    }

    /// <summary>The numbered picture written into the session's work folder; its file (empty when there is none).</summary>
    public string GetPicFile(string no)
    {
        string path = "";
        WritePicOrLinkFile(CESEnum_PicOrLink.ePic, no, ref path);
        return path;
    }

    /// <summary>
    /// The numbered pictures written into dir, each with a thumbnail (at most 100 pixels wide or high) beside it;
    /// number → (thumbnail, original), the original empty unless getOri.
    /// </summary>
    public Dictionary<string, Tuple<string, string>> GetThumbAndOriToLocal(string nos, string dir, bool getOri)
    {
        ClearErr();
        var r = new Dictionary<string, Tuple<string, string>>();
        try
        {
            foreach (var p in GetPicsToLocal(nos, dir))
            {
                string thumb = Path.Combine(dir, p.Key + "_thumb" + Path.GetExtension(p.Value));
                using (var img = System.Drawing.Image.FromFile(p.Value))
                {
                    double k = Math.Min(1.0, 100.0 / Math.Max(img.Width, img.Height));
                    using (var t = img.GetThumbnailImage(Math.Max(1, (int)(img.Width * k)), Math.Max(1, (int)(img.Height * k)), null, IntPtr.Zero))
                        t.Save(thumb, img.RawFormat);
                }
                r[p.Key] = Tuple.Create(thumb, getOri ? p.Value : "");
            }
        }
        catch (Exception ex)
        {
            SetErr(ex);
        }
        return r;
    }

    /// <summary>
    /// The web API's pictures and attachments of new cases (by data table name, each with its reserved number,
    /// field and Base64 content): each file is stored under its number for the case whose field holds it.
    /// </summary>
    public bool BatchInsPicOrLink(Dictionary<string, List<CESType_PicOrLinkInfoByBase64>> files, string rtId, ESRtTables rtts)
    {
        ClearErr();
        try
        {
            var pics = new List<CESType_PicOrLinkInfo>();
            var links = new List<CESType_PicOrLinkInfo>();
            string dir = DBHelper.GetKKWkDir(this.m_oConnState, "");
            Directory.CreateDirectory(dir);
            foreach (var dt in files)
            {
                ESRtTable rtt = rtts.Item(dt.Key);
                foreach (var x in dt.Value)
                {
                    cESParams ps = new cESParams();
                    ps.SetText(0, "No", "%" + x.no + "%");
                    IESRecordset rs = m_oDba.ExecQuery("select " + SqlHelper.SysFldName(CESEnum_SysFld.sysRcId) + " from " + rtt.RealName
                        + " where " + rtt.Fields.ItemById(x.rtfId).RealName + " like ?", ps);
                    if (rs == null) ThrowError(m_oDba.errDescription);
                    string rcId;
                    using (rs) rcId = rs.eof ? "" : rs.get_fieldsText(0);
                    if (rcId == "") continue;
                    string file = Path.Combine(dir, x.no + Path.GetExtension(x.fileName));
                    File.WriteAllBytes(file, Convert.FromBase64String(x.base64));
                    var info = new CESType_PicOrLinkInfo
                    {
                        rcId = rcId, no = x.no, rtId = rtId, rtfId = x.rtfId, sh = x.sh, name = x.fileName,
                        fileName = x.fileName, display = x.fileName, fileType = Path.GetExtension(x.fileName).TrimStart('.'),
                        sourcePath = file
                    };
                    (x.iType == 1 ? pics : links).Add(info);
                }
            }
            var arr = new CESType_PicOrLinkInfo[2, Math.Max(1, Math.Max(pics.Count, links.Count))];
            for (int i = 0; i < pics.Count; i++) arr[0, i] = pics[i];
            for (int i = 0; i < links.Count; i++) arr[1, i] = links[i];
            return InsertPicsAndLinks(arr, pics.Count, links.Count);
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>The template's cases that have pictures or links, as a comma list.</summary>
    public string CasesWithPicsOrLinks(string rtId)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RtId", rtId);
        ps.SetText(1, "RtId1", rtId);
        IESRecordset rs = m_oDba.ExecQuery("select RcId from ES_CasePic where RtId=? union select RcId from ES_CaseLink where RtId=?", ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        string rcIds = "";
        using (rs)
        {
            while (!rs.eof) { Pubfunc.f_appItemToList(rs.get_fieldsText(0), ref rcIds); rs.MoveNext(); }
        }
        return rcIds;
    }

    /// <summary>Writes the numbered picture or link file into the work folder; path gets the file (empty when there is none).</summary>
    public bool WritePicOrLinkFile(CESEnum_PicOrLink type, string no, ref string path)
    {
        ClearErr();
        try
        {
            string dir = DBHelper.GetKKWkDir(this.m_oConnState, "");
            Dictionary<string, string> files = type == CESEnum_PicOrLink.eLink ? GetLinksToLocal(no, dir) : GetPicsToLocal(no, dir);
            path = files.ContainsKey(no) ? files[no] : "";
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    /// <summary>Writes the file of the link numbered no into the work folder of kk; path gets the file.</summary>
    public void WriteLinkFile(string kk, string rcId, string no, ref string path, bool fromNo)
    {
        Dictionary<string, string> files = GetLinksToLocal(no, DBHelper.GetKKWkDir(this.m_oConnState, kk));
        path = files.ContainsKey(no) ? files[no] : "";
    }

    /// <summary>Replaces the file of a case's picture (pic) or link with filePath.</summary>
    public void UpdateFile(string rcId, string no, int saveInto, bool pic, string filePath)
    {
        cESParams ps = new cESParams();
        ps.SetBlob(0, pic ? "Pic" : "FileData", filePath);
        ps.SetText(1, "RcId", rcId);
        ps.SetText(2, "No", no);
        string sql = pic ? "update ES_CasePic set Pic=? where RcId=? and No=?" : "update ES_CaseLink set FileData=? where RcId=? and No=?";
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>
    /// Copies the numbered pictures (isPic) or links of the server database into the case's local
    /// table under kk; a link's file is fetched only with getLinkFile.
    /// </summary>
    public bool CopyToLocal(IDBAccessor localDba, string kk, string nos, bool isPic, bool getLinkFile)
    {
        ClearErr();
        try
        {
            this.localDba = localDba;
            CESEnum_PicOrLink type = isPic ? CESEnum_PicOrLink.ePic : CESEnum_PicOrLink.eLink;
            cESParams ps = new cESParams();
            copyToLocal(type, kk, "select * from " + table(type) + " where No in (" + inList(nos, ps) + ")", ps,
                DBHelper.GetKKWkDir(this.m_oConnState, kk), getLinkFile);
            return true;
        }
        catch (Exception ex)
        {
            SetErr(ex);
            return false;
        }
    }

    private void copyToLocal(CESEnum_PicOrLink type, string kk, string sql, cESParams ps, string dir, bool getLinkFile)
    {
        bool isPic = type != CESEnum_PicOrLink.eLink;
        IESRecordset rs = m_oDba.ExecQuery(sql, ps);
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
                    Directory.CreateDirectory(dir);
                    path = Path.Combine(dir, no + "." + rs.get_fieldsText("Type"));
                    if (!rs.ReadBlobToFile(isPic ? "Pic" : "FileData", path, ref isNull) || isNull) path = "";
                }
                cESParams v = new cESParams();
                v.SetText(0, "kk", kk);
                v.SetText(1, "no", no);
                v.SetText(2, "name", rs.get_fieldsText("Name"));
                v.SetText(3, "type", rs.get_fieldsText("Type"));
                v.SetText(4, "path", path);
                v.SetInt(5, "rtfId", rs.get_fieldsInt("RtfId"));
                v.SetInt(6, "sh", rs.get_fieldsInt("Sh"));
                v.SetInt(7, "r", rs.get_fieldsInt("R"));
                v.SetInt(8, "c", rs.get_fieldsInt("C"));
                string lsql;
                if (isPic)
                {
                    v.SetInt(9, "w", rs.get_fieldsInt("W"));
                    v.SetInt(10, "h", rs.get_fieldsInt("H"));
                    lsql = "insert into case_pic (kk,no,state,name,type,path,rtfId,sh,r,c,w,h) values (?,?,0,?,?,?,?,?,?,?,?,?)";
                }
                else
                {
                    v.SetText(9, "display", rs.get_fieldsText("Display"));
                    v.SetText(10, "fileName", rs.get_fieldsText("FileName"));
                    v.SetInt(11, "rn", rs.get_fieldsInt("Rn"));
                    v.SetInt(12, "cn", rs.get_fieldsInt("Cn"));
                    lsql = "insert into case_link (kk,no,state,name,type,path,rtfId,sh,r,c,display,fileName,rn,cn) values (?,?,0,?,?,?,?,?,?,?,?,?,?,?)";
                }
                if (!local().ExecSql(ref lsql, v)) ThrowError(local().errDescription);
                rs.MoveNext();
            }
        }
    }

    /// <summary>Stores file as the form file of case rcId (ES_CaseFile), replacing the one stored before.</summary>
    public void SaveRcFile_(string rtId, string rcId, string file)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        string sql = "delete from ES_CaseFile where RcId=?";
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
        ps.SetText(1, "RtId", rtId);
        ps.SetText(2, "FileName", Path.GetFileName(file));
        ps.SetBlob(3, "FileData", file);
        sql = "insert into ES_CaseFile (RcId,RtId,FileName,FileData) values (?,?,?,?)";
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>
    /// Writes the stored form file of case rcId into dir under its stored name, which file gets;
    /// false when the case has none.
    /// </summary>
    public bool ReadCaseFile(string rcId, ref string file, string dir)
    {
        cESParams ps = new cESParams();
        ps.SetText(0, "RcId", rcId);
        IESRecordset rs = m_oDba.ExecQuery("select FileName,FileData from ES_CaseFile where RcId=?", ps);
        if (rs == null) ThrowError(m_oDba.errDescription);
        using (rs)
        {
            if (rs.eof) return false;
            string name = rs.get_fieldsText("FileName");
            bool isNull = false;
            Directory.CreateDirectory(dir);
            if (!rs.ReadBlobToFile("FileData", Path.Combine(dir, name), ref isNull) || isNull) return false;
            file = name;
            return true;
        }
    }

    private static string inList(string nos, cESParams ps)
    {
        string[] arr = nos.Split(',');
        for (int i = 0; i < arr.Length; i++) ps.SetText(i, "No" + i, arr[i]);
        return string.Join(",", Array.ConvertAll(arr, x => "?"));
    }
}
