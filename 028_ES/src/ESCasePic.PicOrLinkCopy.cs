using System;
using System.Collections.Generic;
using System.IO;
using CLDBCommon;

/// <summary>
/// The members of ESCasePic that cESM's fills, exports and picture-to-link conversion call.
/// </summary>
public partial class ESCasePic
{
    /// <summary>
    /// Copies the picture or link numbered srcNo into field rtfId of case rcId of template rtId,
    /// at sheet sh, row r, column c, under a new number, which no gets.
    /// </summary>
    public void CopyToField(CESEnum_PicOrLink type, ref string no, string srcNo, string rtId, string label, string prefix, bool inTrans,
        string rcId, int sh, int rtfId, int r, int c, int count = 1)
    {
        string t = table(type);
        string cols = type == CESEnum_PicOrLink.eLink ? "Name,Type,Display,FileName,Rn,Cn,FileData" : "Name,Type,W,H,Pic";
        no = DBHelper.GetSysId_s(m_oDba, type == CESEnum_PicOrLink.eLink ? CESEnum_SysId.SysIdLinkNo : CESEnum_SysId.SysIdPicNo);
        cESParams v = new cESParams();
        v.SetText(0, "RcId", rcId);
        v.SetText(1, "No", no);
        v.SetText(2, "RtId", rtId);
        v.SetInt(3, "RtfId", rtfId);
        v.SetInt(4, "Sh", sh);
        v.SetInt(5, "R", r);
        v.SetInt(6, "C", c);
        v.SetText(7, "OldNo", srcNo);
        string sql = "insert into " + t + " (RcId,No,RtId,RtfId,Sh,R,C," + cols + ") select ?,?,?,?,?,?,?," + cols + " from " + t + " where No=?";
        if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>Deletes the picture or link numbered no of case rcId (its field was emptied).</summary>
    public void DeletePicOrLink(CESEnum_PicOrLink type, string rcId, string no)
    {
        cESParams ps = new cESParams();
        string sql = "delete from " + table(type) + " where No in (" + inList(no, ps) + ") and RcId=?";
        ps.SetText(ps.count, "RcId", rcId);
        if (!m_oDba.ExecSql(ref sql, ps)) ThrowError(m_oDba.errDescription);
    }

    /// <summary>
    /// Writes the picture (or link) numbered no into the folder path names (the work folder of kk
    /// when empty); path gets the file, empty when there is none.
    /// </summary>
    public void WritePicFile(string kk, string no, ref string path, int fromNo = 0, bool isLink = false)
    {
        string dir = string.IsNullOrEmpty(path) ? DBHelper.GetKKWkDir(this.m_oConnState, kk) : path;
        Dictionary<string, string> files = isLink ? GetLinksToLocal(no, dir) : GetPicsToLocal(no, dir);
        path = files.ContainsKey(no) ? files[no] : "";
    }

    /// <summary>
    /// Stores the pictures or links numbered in value (a comma list) again as links, each under a
    /// new link number, and returns the list of the new numbers.
    /// </summary>
    public string ChangeSavePic(string value)
    {
        if (string.IsNullOrEmpty(value)) return value;
        string links = "";
        foreach (string picNo in value.Split(','))
        {
            string no = DBHelper.GetSysId_s(m_oDba, CESEnum_SysId.SysIdLinkNo);
            cESParams v = new cESParams();
            v.SetText(0, "No", no);
            v.SetText(1, "OldNo", picNo);
            string sql = "insert into ES_CaseLink (RcId,No,RtId,RtfId,Name,Type,Sh,R,C,Display,FileName,FileData)"
                + " select RcId,?,RtId,RtfId,Name,Type,Sh,R,C,Name,Name,Pic from ES_CasePic where No=?";
            if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
            Pubfunc.f_appItemToList(no, ref links, ",", false);
        }
        return links;
    }

    /// <summary>
    /// The system password as the file server's "system" login takes it: the SM3 digest that
    /// ES_SysInfo.SysPwd keeps SM4-encrypted (ESSysSettingRepo.CheckPwd accepts it as the md5 form).
    /// </summary>
    public string FileServerSysPwd()
    {
        ESSysSettingRepo repo = new ESSysSettingRepo();
        repo.Connect(this.m_oConnState);
        cESSysSetting setting = repo.GetOne();
        if (setting == null) ThrowError(repo.ErrInfo);
        return string.IsNullOrEmpty(setting.SysPwd) ? "" : DBHelper.DecryptSM4(setting.SysPwd, "");
    }

    /// <summary>
    /// Inserts the pictures (arrPl[0, 0..picCount-1]) and links (arrPl[1, 0..linkCount-1]) of
    /// cases with their files (sourcePath).
    /// </summary>
    public bool InsertPicsAndLinks(CESType_PicOrLinkInfo[,] arrPl, int picCount, int linkCount)
    {
        ClearErr();
        try
        {
            for (int k = 0; k < 2; k++)
            {
                bool isLink = k == 1;
                for (int i = 0; i < (isLink ? linkCount : picCount); i++)
                {
                    CESType_PicOrLinkInfo x = arrPl[k, i];
                    bool hasFile = !string.IsNullOrEmpty(x.sourcePath) && File.Exists(x.sourcePath);
                    cESParams v = new cESParams();
                    v.SetText(0, "RcId", x.rcId);
                    v.SetText(1, "No", x.no);
                    v.SetText(2, "RtId", x.rtId);
                    v.SetInt(3, "RtfId", x.rtfId);
                    v.SetText(4, "Name", x.name);
                    v.SetText(5, "Type", x.fileType);
                    v.SetInt(6, "Sh", x.sh);
                    v.SetInt(7, "R", x.r);
                    v.SetInt(8, "C", x.c);
                    string sql;
                    if (isLink)
                    {
                        v.SetText(9, "Display", x.display);
                        v.SetText(10, "FileName", x.fileName);
                        if (hasFile) v.SetBlob(11, "FileData", x.sourcePath);
                        sql = "insert into ES_CaseLink (RcId,No,RtId,RtfId,Name,Type,Sh,R,C,Display,FileName" + (hasFile ? ",FileData" : "") + ") values (?,?,?,?,?,?,?,?,?,?,?" + (hasFile ? ",?" : "") + ")";
                    }
                    else
                    {
                        if (hasFile) v.SetBlob(9, "Pic", x.sourcePath);
                        sql = "insert into ES_CasePic (RcId,No,RtId,RtfId,Name,Type,Sh,R,C" + (hasFile ? ",Pic" : "") + ") values (?,?,?,?,?,?,?,?,?" + (hasFile ? ",?" : "") + ")";
                    }
                    if (!m_oDba.ExecSql(ref sql, v)) ThrowError(m_oDba.errDescription);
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
}
