using System;
using System.Linq;
using BriroDor.ValueObject;
using ESCore.DataSource;

namespace BriroDor.Models
{
    /// <summary>
    /// The ES data sources of the logged-in application and the tables registered from them, kept by ES's own
    /// repositories.
    /// </summary>
    public class EsWxDataSourceESManager
    {
        private CESError LastError = new CESError();
        public CESError Err
        {
            get { return LastError; }
        }

        private ESDataSourceRepo Connect(CESTypeConnState st)
        {
            ESDataSourceRepo repo = new ESDataSourceRepo();
            repo.Connect(st);
            return repo;
        }

        private ESDBTableRepo ConnectTables(CESTypeConnState st)
        {
            ESDBTableRepo repo = new ESDBTableRepo();
            repo.Connect(st, "", "");
            return repo;
        }

        public cESDataSources GetAll(CESTypeConnState st)
        {
            ESDataSourceRepo repo = Connect(st);
            cESDataSources all = repo.GetAll();
            if (all == null) { LastError.SetError(repo.ErrNumber, repo.ErrDescription); }
            return all;
        }

        public cESDataSource GetOne(CESTypeConnState st, int id)
        {
            ESDataSourceRepo repo = Connect(st);
            cESDataSource ds = repo.GetOne(id);
            if (ds == null) { LastError.SetError(repo.ErrNumber, repo.ErrDescription); }
            return ds;
        }

        /// <summary>
        /// Adds a data source without an Id, updates one with it.
        /// </summary>
        public bool Save(cESDataSource ds, CESTypeConnState st)
        {
            ESDataSourceRepo repo = Connect(st);
            if ((ds.Id == 0 ? repo.Add(ds) : repo.Update(ds)) == null)
            {
                LastError.SetError(repo.ErrNumber, repo.ErrDescription);
                return false;
            }
            return true;
        }

        public bool Delete(CESTypeConnState st, int id)
        {
            ESDataSourceRepo repo = Connect(st);
            if (!repo.Delete(id))
            {
                LastError.SetError(repo.ErrNumber, repo.ErrDescription);
                return false;
            }
            return true;
        }

        public ESDBTable GetDsTable(CESTypeConnState st, int dtId)
        {
            ESDBTableRepo repo = ConnectTables(st);
            ESDBTable dt = repo.GetOne(dtId);
            if (dt == null) { LastError.SetError(repo.ErrNumber, repo.ErrDescription); }
            return dt;
        }

        /// <summary>
        /// The tables and views of a data source that no ES table is registered for yet.
        /// </summary>
        public EsWxDsTables GetTablesNotReged(CESTypeConnState st, int dsId, string dsName)
        {
            ESDataSourceRepo repo = Connect(st);
            CLDBCommon.DBMSTypes dbmsType = CLDBCommon.DBMSTypes.MSSQL2005;
            string db = "";
            DDTables natives = repo.GetNativeTables(dsName, ref dbmsType, ref db);
            if (natives == null)
            {
                LastError.SetError(repo.ErrNumber, repo.ErrDescription);
                return null;
            }
            ESDBTableRepo tabRepo = ConnectTables(st);
            ESDBTables reged = tabRepo.GetAll(new CESType_FilterTable { dsId = dsId }, false);
            if (reged == null)
            {
                LastError.SetError(tabRepo.ErrNumber, tabRepo.ErrDescription);
                return null;
            }
            EsWxDsTables tables = new EsWxDsTables();
            foreach (CESType_DDTable t in natives)
            {
                if (reged.Any(r => string.Equals(r.RealName, t.Name, StringComparison.OrdinalIgnoreCase))) { continue; }
                tables.Add(new EsWxDsTable
                {
                    RealName = t.Name,
                    DisplayName = t.Name,
                    Type = t.type == "V" ? "视图" : "表",
                    Schem = t.schem,
                    Catalog = t.catalog
                });
            }
            return tables;
        }

        /// <summary>
        /// Registers the chosen tables of data source dsId, stopping at the first that fails.
        /// </summary>
        public bool RegDsTables(CESTypeConnState st, int dsId, ESDBTables dts)
        {
            ESDBTableRepo repo = ConnectTables(st);
            foreach (ESDBTable t in dts)
            {
                ESDBTable dt = t;
                dt.DsId = dsId;
                if (!repo.Save(ref dt, true, null))
                {
                    LastError.SetError(repo.ErrNumber, repo.ErrDescription);
                    return false;
                }
            }
            return true;
        }

        public bool UnRegDsTable(CESTypeConnState st, int dtId)
        {
            ESDBTableRepo repo = ConnectTables(st);
            if (!repo.Delete(dtId))
            {
                LastError.SetError(repo.ErrNumber, repo.ErrDescription);
                return false;
            }
            return true;
        }
    }
}
