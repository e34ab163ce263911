/*
 * Holds one folder's identity, path, parent and repository details plus its permission objects,
 * and a list type for collections of them.
 */
using System;

//----------------------------------------------------------------
// 文件夹		folder
//----------------------------------------------------------------
public class ESDmFolder : ESDmBase
{
    public int FolderId;	        public string FolderName;
    public int ParentFolderId;
    /// <summary>
    /// A folder counts as root when its parent id is 0, which includes one whose parent was never
    /// set.
    /// </summary>
    public bool isRoot { get { return ParentFolderId == 0; } }
    public string PathId;	        public string PathName;
    public int FolderLevel;
    public string ParentFolderName;
    public string ParentPathId;
    public string ParentPathName;
    public int RepositoryId; public string RepositoryName;

    public int Inherit_Super = 1;    //继承权限
    public ESDmAuths Auth = new ESDmAuths();      //文件夹权限
    public ESDmFolderUseAuth UseAuth = new ESDmFolderUseAuth();

    public Object Key
    {
        get { return FolderId; }
    }
    /// <summary>
    /// Instances reset here are marked as present in the database.
    /// </summary>
    internal override void InitializeState() { ExistsInDB = true; }
}

public class ESDmFolders : BOList<ESDmFolder>
{
    public ESDmFolders() { }
}
