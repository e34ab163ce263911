using CLDBCommon;



namespace CLNetSF
{
    /// <summary> 
    /// 存文件夹ACI,其描述访问控制
    /// </summary>
    public class cNFSFolderAci
    {
        /// <summary>
        /// 访问控制ID，为1表示后一级文件夹一样
        /// </summary>
        public int AuthId;

        /// <summary>
        /// 访问控制类型:
        /// </summary>
        public int AuthType;

        /// <summary>
        /// 用户ID
        /// </summary>
        public int UserId;

        /// <summary>
        /// 角色ID
        /// </summary>
        public int RoleId;

        /// <summary>
        /// 部门限制范围
        /// </summary>
        public int DeptScope;

        /// <summary>
        /// 文件夹ID,可以得到文件夹得全部路径。
        /// </summary>
        public int FolderId;

        /// <summary>
        /// 用户登录名称
        /// </summary>
        public string UserName = "";

        /// <summary>
        /// 角色名称
        /// </summary>
        public string RoleName = "";

        /// <summary>
        /// 允许向本级文件夹增加子文件夹或文件
        /// </summary>
        public bool CreDir;

        /// <summary>
        /// 允许删除本级文件夹
        /// </summary>
        public bool DelDir;

        /// <summary>
        /// 允许重命名本级文件夹
        /// </summary>
        public bool RenameDir;

        /// <summary>
        /// 允许增加文件
        /// </summary>
        public bool CreFile;

        /// <summary>
        /// 允许修改文件内容和属性
        /// </summary>
        public bool UpdFile;

        /// <summary>
        /// 允许删除文件
        /// </summary>
        public bool DelFile;

        /// <summary>
        /// 允许下载文件
        /// </summary>
        public bool DownLoadFile;

        /// <summary>
        /// 允许列出子文件夹
        /// </summary>
        public bool ListSub;

        /// <summary>
        /// 部门限制范围涉及的部门ID
        /// </summary>
        public string DeptIds = "";

        /// <summary>
        /// 部门限制范围涉及的部门名称。
        /// </summary>
        public string DeptNames = "";

        /// <summary>The kind of the entry's holder ("ESUser" or "ESRole"), its name and id.</summary>
        public string ClassName { get { return UserId != 0 ? "ESUser" : "ESRole"; } }
        public string ObjectName { get { return UserId != 0 ? UserName : RoleName; } }
        public int Id { get { return UserId != 0 ? UserId : RoleId; } }

    }

    /// <summary>
    /// 存如某个节点的操作权限(最后一个ACE符合，不再往上层回溯)
    /// </summary>
    public class cNFSAci
    {
        /// <summary>
        /// This class holds the same eight rights as cNFSFolderAci, resolved for one node from the
        /// last matching entry of its ACL.
        /// </summary>
        public bool CreDir;
        /// <summary>
        /// The delete right applies to the node's own folder.
        /// </summary>
        public bool DelDir;
        public bool RenameDir;
        public bool CreFile;
        public bool UpdFile;
        public bool DelFile;
        /// <summary>
        /// Download is kept separate from UpdFile, so a file can be downloadable without being
        /// editable.
        /// </summary>
        public bool DownLoadFile;
        /// <summary>
        /// ListSub controls whether the subfolders of this node are listed.
        /// </summary>
        public bool ListSub;
    }


    /// <summary>
    /// 文件夹访问控制, 所有的AC存成List,从节点-》根节点的AC组
    /// </summary>
    public class cNFSFolderAcl : System.Collections.Generic.List<cNFSFolderAci> {
        /// <summary>The entries; their number; 1 when the folder has rights of its own (entries), else 0.</summary>
        public cNFSFolderAcl Aci { get { return this; } }
        public int AciCount { get { return Count; } }
        public int JoinMode { get { return Count > 0 ? 1 : 0; } }
    }
}
namespace CLNetSF
{
    /// <summary>
    /// 访问控制查询类
    /// </summary>
    public class CESType_FolderFilter
    {
        /// <summary>
        /// 服务器ID
        /// </summary>
        public int ServerId { get; set; }

        /// <summary>
        /// 服务器别名
        /// </summary>
        public string ServerName { get; set; }

        /// <summary>
        /// 排除自动匹配路径
        /// </summary>
        public string ExceptNames { get; set; }

        /// <summary>
        /// 不可用所有的ACL均在此查看
        /// </summary>
        public bool NoUse { get; set; }

        /// <summary>
        /// 是否主目录
        /// </summary>
        public bool IsHostDir { get; set; }

        /// <summary>
        /// 由于Directory表区分应用，所以分别提供AppId
        /// </summary>
        public int AppId { get; set; }

    }
}
