using CLDBCommon;
using ESBasic;

namespace ES
{
    /// <summary>
    /// 应用程序数据结构
    /// </summary>
    public class cESApplication:BOItem
    {
        public int AppId ;
        internal int _IdBeforeChange ;
    
        public string AppName="";
        internal string _AppNameBeforeChange="";
        public string Alias="";
        internal string _AliasBeforeChange="";
        public bool MultiPwd;
        public int MaxUn;
        public string Db="";
        public string DbPath="";
        public string Icon="";
        /// <summary>1 for the mobile app's own application, and for one that may not be deleted (columns of ES_Application).</summary>
        public int IsPhone;
        public int NotAllowDel;
        /// <summary>
        /// Defaults to All unless it is set to another role.
        /// </summary>
        public CESEnum_SyncRole SyncRole = CESEnum_SyncRole.All;

        internal override void RefreshByDB_()
        {
            // Records the loaded key, name and alias, and marks the item as stored, so that later
            // changes to these fields can be told apart from the saved values.
            _IdBeforeChange = this.AppId;
            this.ExistsInDB = true;
            _AppNameBeforeChange = this.AppName;
            _AliasBeforeChange = this.Alias;
        }
    }

    /// <summary>
    /// 应用程序的的集合
    /// </summary>
    public class cESApplications:BOList<cESApplication>
    {
    }
}
