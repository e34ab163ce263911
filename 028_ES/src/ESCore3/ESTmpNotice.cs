using System.Data;
using CLDBCommon;
namespace ESCore3
{
    /// <summary>
    /// Notice rule item. Its text fields start as empty strings, not null.
    /// </summary>
    public class ESTmpNotice : BOItem
    {
        #region Members
        public string RtId = "";   //Rule Template Id
        public string RtName = "";  //Template Name
        public string Expr = "";   //condition
        /// <summary>
        /// Copies Expr into Expr_0 and sets ExistsInDB to true.
        /// </summary>
        internal override void RefreshByDB_()
        {
            Expr_0=Expr;
            ExistsInDB = true;
        }
        internal string Expr_0 = "";
        public string Spec = "";
        public int AppId;   //alert application Id
        public string Db = "";
        public bool ExpHasSysDate;
        public bool HasEndTime;
        public int ValidDays = 0;

        #endregion

        #region Constructor

        public ESTmpNotice()
        {

        }

        #endregion

    }

    public class ESTmpNotices : BOList<ESTmpNotice>
    {

    }
}
