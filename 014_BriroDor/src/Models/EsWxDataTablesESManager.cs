using System;

namespace BriroDor.Models
{
    /// <summary>
    /// The ES tables a WeChat query may be designed on, read by ES's table repository.
    /// </summary>
    public class EsWxDataTablesESManager
    {
        private CESError LastError = new CESError();
        public CESError Err
        {
            get { return LastError; }
        }

        private ESDBTableRepo Connect(CESTypeConnState st)
        {
            ESDBTableRepo repo = new ESDBTableRepo();
            repo.Connect(st, "", "");
            return repo;
        }

        /// <summary>
        /// The tables registered from data source dsId.
        /// </summary>
        public ESDBTables GetAll(CESTypeConnState st, int dsId)
        {
            ESDBTableRepo repo = Connect(st);
            ESDBTables dts = repo.GetAll(new CESType_FilterTable { dsId = dsId }, false);
            if (dts == null) { LastError.SetError(repo.ErrNumber, repo.ErrDescription); }
            return dts;
        }

        /// <summary>
        /// The tables the logged-in user may design queries on.
        /// </summary>
        public ESDBTables GetAllForDesigner_Qry(CESTypeConnState st)
        {
            ESDBTableRepo repo = Connect(st);
            ESDBTables dts = repo.GetAllForDesigner_Qry(st.loginInfo.userId);
            if (dts == null) { LastError.SetError(repo.ErrNumber, repo.ErrDescription); }
            return dts;
        }
    }
}
