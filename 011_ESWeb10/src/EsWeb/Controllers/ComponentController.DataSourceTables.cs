/*
 * Registers tables and views of an external data source as stored table definitions, and serves
 * the data that an admin tree of map nodes needs. GetDsTbl, RegDsTbl and RegDsTbls each look up
 * the data source by name and read the live column list through GetNativeTabDef, which also yields
 * a link name and a mapped flag. Stored field names, types and designer permissions are then laid
 * over those columns. GetDsTbl returns the result to the client, while the two Reg methods write
 * it back through saveRegFldsTable. Every method relies on the controller's shared `st`, UserId
 * and EchoError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Linq.Expressions;
using EsWeb.Models;
namespace EsWeb.Controllers
{
    public partial class ComponentController : ModuleController
    {
        /// <summary>
        /// Builds the edit form for one table: live columns from the source, with display names,
        /// stored types and per-designer permissions filled in from the saved registration when
        /// tblId is not 0.
        /// </summary>
        public ApiResult GetDsTbl( int    tblId,
                                   string dsName,
                                   string scheme,
                                   string tblName, string type)
        {
            ESDataSourceRepo DsRepo = new ESDataSourceRepo();
            DsRepo.Connect(st);
            cESDataSource fds = DsRepo.GetOne(dsName);
            if (fds == null) EchoError(DsRepo);
            
            string Lnk = "";
            bool mapped = false;
            // Home-instance sources pass an empty source name. Lnk and mapped come back by
            // reference, and mapped later decides whether any designer may get the Map right.
            DDColumns DdCols = DsRepo.GetNativeTabDef(fds.SqlHomeInst ? "" : dsName, fds.DbmsType, fds.Db, tblName, scheme, ref Lnk, ref mapped);
            if ( DdCols == null ) EchoError(DsRepo);

            List<DsFldParam> flds = (from c in DdCols
                                            select new DsFldParam
                                            {
                                                ColumnName = c.columnName,
                                                MapType    = c.mapType,
                                                Length     = c.Length,
                                                Nullable   = c.nullable,
                                                BaseType   = c.baseType
                                            }).ToList();

            ESUsers         allDrs   = _GetAllDesigners();
            string dspName = tblName;
            // Every designer is listed, not only those with an ACL entry, so designers without one
            // keep the default Qry, Rewrite and Map values of DsDesignerAuthParam.
            List<DsDesignerAuthParam> auths = (from u in allDrs select new DsDesignerAuthParam { Id=u.Id, Name=u.Name}).ToList();
            if (tblId != 0)
            {
                ESDBTableRepo tblRepo = new ESDBTableRepo();
                tblRepo.Connect(st);
                ESDBTable tbl = tblRepo.GetOne(tblId);
                if (tbl == null) EchoError(tblRepo);
                dspName = tbl.Name;
                foreach (var fl in flds)
                {
                    // Stored fields are matched to live columns by RealName. A column with no
                    // stored field keeps DispName unset, and a stored field whose column is gone
                    // is simply not shown.
                    var f = tbl.Fields.Find(x => x.RealName == fl.ColumnName);
                    if (f != null)
                    {
                        fl.DispName = f.Name;
                        fl.FldBaseType = f.BaseType;
                        fl.FldPicType = f.PicType;
                    }
                }
                foreach (var dr in auths)
                {
                    // Stored rights are used only if the designer has an ACL entry. Rewrite is
                    // forced off for views (type "V") and for UDBDA sources, and Map is kept only
                    // when the table is mapped.
                    var i = tbl.Acl.Find(x => x.UserId == dr.Id); if (i != null) { dr.Qry = i.Qry; dr.Rewrite = (i==null || type=="V" || fds.DbmsType == CLDBCommon.DBMSTypes.UDBDA? false : i.Rewrite); dr.Map = (i!=null && mapped ? i.Map : false); }
                }
            }
            // opt tells the client which options apply, for example a view gives rewrite = false
            // whatever the stored ACL holds.
            return Api(new
            {
                tblName = dspName,
                flds    = flds,
                auth    = new { auths=auths, opt = new { map=mapped, rewrite=(type=="V" || fds.DbmsType == CLDBCommon.DBMSTypes.UDBDA? false : true) } }
            });
        }

        /// <summary>
        /// Deletes registrations one id at a time, so ids before a failing one have already been
        /// passed to Delete when the error is reported.
        /// </summary>
        public ApiResult UnregDsTbls( List<int> ids )
        {
            ESDBTableRepo tblRepo = new ESDBTableRepo();
            tblRepo.Connect(st);
            foreach (var id in ids)
                if (!tblRepo.Delete(id)) EchoError(tblRepo);
            return Api();
        }

        /// <summary>
        /// Saves one table registration. The source definition is read again here, so the link
        /// name, mapped flag, types, lengths and nullability come from the database rather than
        /// from the client, which supplies only names, picture types and rights.
        /// </summary>
        public ApiResult RegDsTbl(int tblId, string dsName, string scheme, string tblName, string type, string dispName, List<DsFldParam> flds, List<DsDesignerAuthParam> auths)
        {
            ESDataSourceRepo DsRepo = new ESDataSourceRepo();
            DsRepo.Connect(st);
            cESDataSource fds = DsRepo.GetOne(dsName);
            if (fds == null) EchoError(DsRepo);

            string Lnk = "";
            bool mapped = false;
            DDColumns DdCols = DsRepo.GetNativeTabDef(fds.SqlHomeInst ? "" : dsName, fds.DbmsType, fds.Db, tblName, scheme, ref Lnk, ref mapped);
            if (DdCols == null) EchoError(DsRepo);


            ESDBTableRepo tblRepo = new ESDBTableRepo();
            tblRepo.Connect(st);
            // tblId 0 means a new registration; any other id loads the stored one so that its
            // existing fields can be matched and kept.
            ESDBTable tbl = tblId == 0 ? new ESDBTable() :  tblRepo.GetOne(tblId);
            tbl.RealName     = tblName;  tbl.FdsName  = dsName; tbl.DsId = fds.Id;
            tbl.LinkName     = Lnk;      tbl.CanMap   = mapped; tbl.IsView = type =="V";
            tbl.Schem        = scheme;   tbl.Catalog  = fds.Db; tbl.FdsDbmsType = fds.DbmsType;
            tbl.Created      = true;
            
            // Stored fields whose column is not in the submitted list are collected first and
            // removed afterwards, so Fields is not changed while it is being enumerated.
            var names        = (from f in tbl.Fields where (flds.Find(x => x.ColumnName == f.RealName ) == null) select f).ToList();
            foreach (var name in names) { tbl.Fields.Remove(name); }
            foreach ( var fld in flds)
            {
                var f = tbl.Fields.Where(x => x.RealName == fld.ColumnName).FirstOrDefault();
                if (f == null) { f = new ESDBField(); f.Name = fld.DispName; tbl.Fields.Add(f); }
                // A rename takes the field out of Fields before Name changes and adds it back
                // afterwards, instead of editing it in place.
                if ( fld.DispName != f.Name) { tbl.Fields.Remove(f); f.Name = fld.DispName; tbl.Fields.Add(f); }
                f.RealName = fld.ColumnName;
                f.InnerType = fld.MapType;
                f.NotNull = !fld.Nullable ;
                f.BaseType = fld.BaseType;
                // BaseType is taken from the source column (fld.BaseType), while PicType is the
                // client's choice.
                f.PicType = fld.FldPicType;
                // Text columns keep their length only up to 32767. Longer ones keep the old
                // length, and an ntext column becomes long text. For example, a varchar(100) gets
                // L = 100, and an ntext column reporting 1073741823 becomes long text.
                if (f.BaseType== CESEnum_BaseType.esBaseTypeString)
                {
                    if (fld.Length <= 32767)
                        f.L = fld.Length;
                    else if ( f.InnerType.ToLower() == "ntext")
                        f.BaseType = CESEnum_BaseType.esBaseTypeNText;
                }
            }

            // The ACL is rebuilt from scratch, so a designer left out of auths loses any earlier
            // entry for this table.
            tbl.Acl        = new ESDtDesignerAcl();
            foreach( var auth in auths )
            {
                var designer = tbl.Acl;
                var acl = new CESType_DtDesignerACI
                {
                    UserId = auth.Id,
                    Qry = auth.Qry,
                    Rewrite = (type == "V" || fds.DbmsType == CLDBCommon.DBMSTypes.UDBDA ? false : auth.Rewrite),
                    Map = (mapped ? auth.Map : false)
                }; designer.Add(acl);
            }

            cESM m = new cESM();
            m.Connect(st);
            // The name before the rename is captured and passed along with the table, so
            // saveRegFldsTable receives both the old and the new display name; a new table has no
            // earlier name.
            string oldName = tbl.Name;
            tbl.Name = dispName;
            if (!m.saveRegFldsTable(ref tbl, oldName)) EchoError(m);
            return Api();
        }

        /// <summary>
        /// Registers several tables of one source in a single call. No field list comes from the
        /// client, so each table's columns are read from the source and the display names and types
        /// already stored are kept.
        /// </summary>
        public ApiResult RegDsTbls(string dsName, List<DsTableParam> tbls, List<DsDesignerAuthParam> auths)
        {
            ESDataSourceRepo DsRepo = new ESDataSourceRepo();
            DsRepo.Connect(st);
            cESDataSource fds = DsRepo.GetOne(dsName);
            if (fds == null) EchoError(DsRepo);

            ESDBTableRepo tblRepo = new ESDBTableRepo();
            tblRepo.Connect(st);

            foreach( var tbl in tbls )
            {

                string Lnk = "";
                bool mapped = false;
                DDColumns DdCols = DsRepo.GetNativeTabDef(fds.SqlHomeInst ? "" : dsName, fds.DbmsType, fds.Db, tbl.TblName, tbl.Scheme, ref Lnk, ref mapped);
                if (DdCols == null) EchoError(DsRepo);
                List<DsFldParam> flds = (from c in DdCols
                                         select new DsFldParam
                                         {
                                             ColumnName = c.columnName,
                                             MapType = c.mapType,
                                             Length = c.Length,
                                             Nullable = c.nullable,
                                             BaseType = c.baseType
                                         }).ToList();

                ESDBTable dtbl = tbl.TblId == 0 ? new ESDBTable() : tblRepo.GetOne(tbl.TblId);
                dtbl.RealName = tbl.TblName; dtbl.FdsName = dsName; dtbl.DsId = fds.Id;
                dtbl.LinkName = Lnk; dtbl.CanMap = mapped; dtbl.IsView = tbl.Type == "V";
                dtbl.Schem = tbl.Scheme; dtbl.Catalog = fds.Db; dtbl.FdsDbmsType = fds.DbmsType;
                dtbl.Created = true;


                // Only an already registered table has names to carry over. For a new table
                // DispName stays unset, and each new field is created with that value as its Name.
                if (dtbl.Fields.Count > 0)
                {
                    foreach (var fld in flds)
                    {
                        var f = dtbl.Fields.Find(x => x.RealName == fld.ColumnName);
                        if (f != null)
                        {
                            fld.DispName = f.Name;
                            fld.FldBaseType = f.BaseType;
                            fld.FldPicType = f.PicType;
                        }
                    }
                }

                var names = (from f in dtbl.Fields where (flds.Find(x => x.ColumnName == f.RealName) == null) select f).ToList();
                foreach (var name in names) { dtbl.Fields.Remove(name); }
                foreach (var fld in flds)
                {
                    var f = dtbl.Fields.Where(x => x.RealName == fld.ColumnName).FirstOrDefault();
                    if (f == null) { f = new ESDBField(); f.Name = fld.DispName; dtbl.Fields.Add(f); }
                    if (fld.DispName != f.Name) { dtbl.Fields.Remove(f); f.Name = fld.DispName; dtbl.Fields.Add(f); }
                    f.RealName = fld.ColumnName;
                    f.InnerType = fld.MapType;
                    f.NotNull = !fld.Nullable;
                    f.BaseType = fld.BaseType;
                    f.PicType = fld.FldPicType;
                    // The length rule of RegDsTbl is applied here as well: up to 32767 the length
                    // is kept, and an ntext column over that limit becomes long text.
                    if (f.BaseType == CESEnum_BaseType.esBaseTypeString)
                    {
                        if (fld.Length <= 32767)
                            f.L = fld.Length;
                        else if (f.InnerType.ToLower() == "ntext")
                            f.BaseType = CESEnum_BaseType.esBaseTypeNText;
                    }
                }

                // Every table in the batch gets the same designer list. Rewrite and Map are still
                // limited per table by its own type and mapped flag.
                dtbl.Acl = new ESDtDesignerAcl();
                foreach (var auth in auths)
                {
                    var designer = dtbl.Acl;
                    var acl = new CESType_DtDesignerACI
                    {
                        UserId = auth.Id,
                        Qry = auth.Qry,
                        Rewrite = (tbl.Type == "V" || fds.DbmsType == CLDBCommon.DBMSTypes.UDBDA ? false : auth.Rewrite),
                        Map = (mapped ? auth.Map : false)
                    }; designer.Add(acl);
                }

                cESM m = new cESM();
                m.Connect(st);
                string oldName = dtbl.Name;
                dtbl.Name = tbl.Disp;
                // Tables saved before a failing save have already been written when the error is
                // reported.
                if (!m.saveRegFldsTable(ref dtbl, oldName)) EchoError(m);
            }
            return Api();
        }

        /// <summary>
        /// Gathers everything the map-node property panel needs: objects of type "5" as pls, the
        /// user's banners of kind 2, a tree of template classes, and per-banner option lists in
        /// objPara.
        /// </summary>
        [Auth(new[] { "AuthAdmin" })]
        public ApiResult GetMapNodeProp()
        {
            cESBannerRepo bRepo = new cESBannerRepo();
            bRepo.Connect(st);

            cBORepo boRepo = new cBORepo();
            boRepo.Connect(st);
            cBOs PLs     = boRepo.GetAll(new CESType_FilterObj
                                        {
                                            UserId = 0,
                                            OpType = 1,
                                            ObjTypes  = "5"
                                        });
            var pls      = (from pl in PLs  select new NameValueParam<string, int> {Name=pl.Name, Value=pl.ObjId}  ).ToList();

            cESBanners bs = bRepo.GetAll(2, UserId);
            // Every banner is sent with showme = false.
            var banners  = from b in  bs select new { id = b.BannerId, title = b.BannerName, showme = false };
            var objPara  = new Dictionary<int, Object>();
            
            // The candidate objects for the View banner and for custom banners are the ones of
            // types 1, 2 and 6.
            cBOs opts = boRepo.GetAll(new CESType_FilterObj { UserId = 0, OpType = 1, ObjTypes  = "1,2,6"});
            var dmf      = new ESDmFolderRepo( st );
            // objPara is keyed by banner id. A DmQuery banner gets its search folders, a View
            // banner gets every object in opts, and a banner that is not built in gets only the
            // objects created by users it allows. Dictionary.Add throws if one banner id meets
            // more than one of these cases.
            foreach (var banner in bs)
            {
                if (banner.BannerId == (int)BannerId.DmQuery)
                {
                    var xjfs = dmf.GetAll((int)CESEnum_DmFolderTypes.Search);
                    if (xjfs == null) EchoError(dmf.ErrNumber, dmf.ErrDescription);
                    objPara.Add(banner.BannerId, (from j in xjfs select new NameValueParam<string, int> { Name = j.FolderName, Value = j.FolderId }).ToList());
                }
                if (banner.BannerId == (int)BannerId.View )
                {
                    objPara.Add(banner.BannerId, (from o in opts select new { name = o.Name, icon = o.LogoPath, objType = o.ObjType, objClass = o.ClassId }).ToList());
                }
                if (!banner.BuiltIn)
                {
                    var banner1  = bRepo.GetOne(banner.BannerId);
                    var uids = bRepo.GetDsUnameEnableAuths(UserId,banner.BannerId);
                    // Creator names are matched in lower case, and a null creator becomes an empty
                    // string first, so the comparison never runs on null.
                    objPara.Add(banner.BannerId, (from o in opts where uids.Contains((o.CreUName ?? "").ToLower()) select new { name = o.Name, icon = o.LogoPath, objType = o.ObjType, objClass = o.ClassId }).ToList());
                }
            }
            var tmpClss = GetTmpClasses();
            return Api(new
            {
                definedTmpClss = MakeTmpClassesForTree( tmpClss ),
                banners = banners,
                objPara = objPara,
                pls     = pls
            });
        }


        [Auth(new[] { "AuthAdmin" })]
        public ApiResult GetGuidingMaps()
        {
            // Admins pass 0 as the user id and other callers pass their own UserId, which decides
            // which map objects are returned.
            cBOs all = GetAllBOsForDesigner(-1, IsAuthAdmin ? 0: UserId, 0, CESEnum_objType.objMap);
            // Each map is sent as value = ObjId, name = Name, with the whole object attached under
            // obj.
            var ret   = ( from m in all select new { value = m.ObjId, name = m.Name, obj =  m } );
            return Api( ret );
        }
    }
}
