/*
 * Holds one document record as public fields: ids, repository and folder placement, names and
 * paths, revision and version, a size split into G, M and KB parts, CRC, state, and checkout,
 * creator and commit details, plus Local-prefixed values and server address data. OnLoaded marks
 * the object as stored and snapshots its id.
 */
using System;
using ClESNfs;
using ESCore3;
using CLDBCommon;

public class ESDmDoc : ESDmBase
{

    public int DocId;
    public int DocId_0;

    public int Revision;

    public int RepositoryId;

    public int FolderId;

    public string DocName;

    public string FilenameUser;

    public string RelativePhyPath;

    public string Version;

    public int CaxDocType;

    public int OperatorId;

    public string OperatorName;

    public DateTime OperateTime;
    public int SizeG;
    public int SizeM;
    public int SizeKB;
    public string CRC;

    public int State;

    public string Ext;

    public int CheckoutById;

    public string CheckoutByName;

    public DateTime CheckoutTime;

    public int CreatorId;

    public string CreatorName;

    public DateTime CreateTime;

    public string PathId;

    public string PathName;

    public string FolderName;

    public string RepositoryName;

    public int FileId;

    public string CheckOutComputerName;

    public string CheckOutComputerIp;

    public string CheckOut_kk;

    /// <summary>
    /// Computed on each read by passing the three size parts to Pubfunc.GetFileSizeSpec.
    /// </summary>
    public string FileSizeSpec
    {
        get
        {
            return Pubfunc.GetFileSizeSpec(SizeG, SizeM, SizeKB);
        }
    }

    public string LocalCRC;

    public string LocalCheckOut_kk;

    public int LocalRevision;


    public string LocalPath;

    public string Server;

    public int Port;

    public string RepositoryPhypath;

    public int CommitById;

    public string CommitByName;

    public string DependOnDocs;

    internal override void OnLoaded()
    {
        // DocId_0 keeps the id as loaded, apart from any later assignment to DocId.
        DocId_0 = DocId;
        ExistsInDB = true;
    }
}
