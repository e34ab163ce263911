/*
 * Holds client-side models and stores for the document module: a per-machine settings file,
 * per-user document column layouts and log records. ESDmSetting reads and writes a workDir value
 * in an XML file beside the application. If that XML cannot be read it falls back to a .dat file
 * or a fresh empty file. Only the read path creates a missing file, so GetWorkDir has to run
 * before SetWorkDir. ESDmColSettingRepo loads a user's rows from ES_DMCOL_SETTING and repairs them
 * against the twelve known columns. Its Save replaces them by deleting and re-adding in one
 * transaction. ESDmLog and ESDmLogDetail carry a log header and its numbered details.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;
using System.Collections.Generic;

using ESBasic;
using CLDBCommon;

    /// <summary>
    /// 客户端设置。
    /// </summary>
    public class ESDmSetting : ESDmBase
    {
        /// <summary>
        /// Starts as Settings.xml in the application base directory; getFile may switch it to the
        /// same name with a .dat extension, and save then writes to whichever file was chosen.
        /// </summary>
        private string fileName = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.xml");
        /// <summary>
        /// Element and attribute names of the stored layout: root, then dm, then props holding prop
        /// elements whose name attribute is the key and whose v attribute is the value.
        /// </summary>
        private string xmlName = "props";
        private string xmlName2 = "prop";
        private string xmlPropName = "name";
        private string xmlPropValue = "v";

        private string workDir;
        /// <summary>
        /// Becomes true only after save has written the file; nothing in this class resets it.
        /// </summary>
        public bool hadSetLocPath;

        internal override void InitializeState()
        {
            base.ExistsInDB = true;
        }

        /// <summary>
        /// Returns the last stored workDir. If load fails, the error is set and the in-memory value
        /// is returned instead (null on a new object), so callers should check the error info as
        /// well.
        /// </summary>
        public string GetWorkDir()
        {
            base.ClearErr();
            load();
            return this.workDir;
        }
        /// <summary>
        /// Keeps the value in memory even when writing fails, so a later GetWorkDir that finds no
        /// entry in the file still returns it.
        /// </summary>
        public bool SetWorkDir(string v)
        {
            base.ClearErr();
            this.workDir = v;
            return save();
        }

        /// <summary>
        /// Rewrites the dm/props section with a single workDir prop. It loads this.fileName
        /// directly, without getFile, so the file must already exist; any exception, such as a
        /// missing file, is stored as the error and yields false.
        /// </summary>
        private bool save()
        {
            try
            {
                XmlDocument xmldoc = new XmlDocument();
                // A null resolver stops XmlDocument from fetching external DTDs or entities while
                // parsing.
                xmldoc.XmlResolver = null;
                xmldoc.Load(this.fileName);

                XmlElement props = findEle(xmldoc);
                XmlElement parent;
                if (props == null)
                {
                    // When props is missing, the dm element is reused if present and otherwise
                    // created under the root, then a new props is added to it.
                    parent = (XmlElement)xmldoc.DocumentElement.SelectSingleNode("./dm");
                    if (parent == null)
                    {
                        parent = xmldoc.CreateElement("dm");
                        xmldoc.DocumentElement.AppendChild(parent);
                    }
                    props = xmldoc.CreateElement(this.xmlName);
                    parent.AppendChild(props);
                }
                else
                {
                    // RemoveAll drops every child and attribute of props, so any other prop
                    // entries stored there are lost and only workDir is written back.
                    props.RemoveAll();
                }

                parent = xmldoc.CreateElement(this.xmlName2);
                props.AppendChild(parent);

                parent.SetAttribute(this.xmlPropName, "workDir");
                parent.SetAttribute(this.xmlPropValue, this.workDir);

                xmldoc.Save(this.fileName);

                this.hadSetLocPath = true;

                return true;
            }
            catch (Exception ee)
            {
                base.SetErr(ee);
                return false;
            }
        }
        /// <summary>
        /// Reads workDir from the file picked by getFile, which creates an empty settings file if
        /// needed. A missing props section or no prop elements counts as success and leaves workDir
        /// unchanged; with several workDir entries the last one wins.
        /// </summary>
        private bool load()
        {
            try
            {
                XmlDocument xmldoc = new XmlDocument();
                xmldoc.XmlResolver = null;
                xmldoc.Load(getFile());

                XmlElement props = findEle(xmldoc);
                if (props == null)
                {
                    return true;
                }

                XmlNodeList nodes = props.GetElementsByTagName(this.xmlName2);
                if (nodes.Count == 0)
                {
                    return true;
                }

                foreach (XmlElement ele in nodes)
                {
                    if (ele.GetAttribute(this.xmlPropName) == "workDir")
                    {
                        this.workDir = ele.GetAttribute(this.xmlPropValue);
                    }
                }

                return true;
            }
            catch (Exception ee)
            {
                base.SetErr(ee);
                return false;
            }
        }

        /// <summary>
        /// Returns the dm/props element directly under the document root, or null when either level
        /// is missing.
        /// </summary>
        private XmlElement findEle(XmlDocument xmldoc)
        {
            XmlElement props = (XmlElement)xmldoc.DocumentElement.SelectSingleNode("./dm/props");

            return props;
        }

        /// <summary>
        /// Chooses a readable settings file. If Settings.xml exists but does not parse, the name
        /// switches to Settings.dat. If that also fails to load, or the chosen file does not exist,
        /// an empty Settings root element is written to it. For example, a corrupt Settings.xml
        /// with no Settings.dat leaves the corrupt file untouched and creates Settings.dat.
        /// </summary>
        private string getFile()
        {
            bool isOK = true;
            if (File.Exists(this.fileName))
            {
                try
                {
                    XmlDocument xmldoc = new XmlDocument();
                    xmldoc.XmlResolver = null;
                    xmldoc.Load(this.fileName);
                }
                catch
                {
                    this.fileName = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(this.fileName),
                        System.IO.Path.GetFileNameWithoutExtension(this.fileName) + ".dat");
                    try
                    {
                        XmlDocument xmldoc = new XmlDocument();
                        xmldoc.XmlResolver = null;
                        xmldoc.Load(this.fileName);
                    }
                    catch
                    {
                        isOK = false;
                    }
                }
            }

            if ((!File.Exists(this.fileName)) || (!isOK))
            {
                XmlDocument xmldoc = new XmlDocument();
                XmlElement root = xmldoc.CreateElement("Settings");
                File.WriteAllText(this.fileName, root.OuterXml);
            }

            return this.fileName;
        }
        
    }

    #region ESDmColSetting
    /// <summary>
    /// One column of the document list for one user: the column key, display order, show flag and
    /// sort setting, as stored in ES_DMCOL_SETTING.
    /// </summary>
    public class ESDmColSetting : ESDmBase
    {
        public string ColKey;
        public int UserId;
        public int OrderNo;
        public int ShowCol;
        public int Sorting;

        /// <summary>
        /// Set as a side effect of reading ColName, so it only matches ColKey after ColName has
        /// been read; an unknown key leaves it unchanged.
        /// </summary>
        public CESEnum_DOCCOLS_DM DefaultIndex;
        /// <summary>
        /// Maps ColKey, compared in upper case, to a localized caption with a built-in fallback
        /// text, and updates DefaultIndex to the matching column. An unknown key gives an empty
        /// caption; ColKey must be non-null because ToUpper is called on it.
        /// </summary>
        public string ColName
        {
            get
            {
                string name = "";
                switch (ColKey.ToUpper())
                { 
                    case "DOC_NAME":
                        name = ResourceExternal.LoadResString("R57801", "文档名称");
                        DefaultIndex = CESEnum_DOCCOLS_DM.DocName;
                        break;
                    case "PATH_NAME":
                        name = ResourceExternal.LoadResString("R57802", "文档库路径");
                        DefaultIndex = CESEnum_DOCCOLS_DM.Path;
                        break;
                    case "FILENAME_USER":
                        name = ResourceExternal.LoadResString("R57803", "文件名");
                        DefaultIndex = CESEnum_DOCCOLS_DM.FileName;
                        break;
                    case "CAXDOCTYPE":
                        name = ResourceExternal.LoadResString("R57804", "文档类型");
                        DefaultIndex = CESEnum_DOCCOLS_DM.DocType;
                        break;
                    case "STATE":
                        name = ResourceExternal.LoadResString("R57805", "状态");
                        DefaultIndex = CESEnum_DOCCOLS_DM.State;
                        break;
                    case "VERSION":
                        name = ResourceExternal.LoadResString("R57806", "当前版本号");
                        DefaultIndex = CESEnum_DOCCOLS_DM.VersionDM;
                        break;
                    case "OPERATE_TIME":
                        name = ResourceExternal.LoadResString("R57814", "修改时间");
                        DefaultIndex = CESEnum_DOCCOLS_DM.OperateTime;
                        break;
                    case "LOCAL_PATH":
                        name = ResourceExternal.LoadResString("R57808", "本地副本");
                        DefaultIndex = CESEnum_DOCCOLS_DM.CopyLoc;
                        break;
                    case "CHECKOUT_BY_NAME":
                        name = ResourceExternal.LoadResString("R57810", "签出人");
                        DefaultIndex = CESEnum_DOCCOLS_DM.CheckoutByName;
                        break;
                    case "CREATOR_NAME":
                        name = ResourceExternal.LoadResString("R57811", "创建人");
                        DefaultIndex = CESEnum_DOCCOLS_DM.CreatorName;
                        break;
                    case "CREATE_TIME":
                        name = ResourceExternal.LoadResString("R57812", "创建时间");
                        DefaultIndex = CESEnum_DOCCOLS_DM.CreateTime;
                        break;
                    case "OPERATOR_NAME":
                        name = ResourceExternal.LoadResString("R57813", "修改人");
                        DefaultIndex = CESEnum_DOCCOLS_DM.OperatorName;
                        break;

                    default:
                        name = "";
                        break;

                }
                return name;
            }
        }

        internal override void InitializeState()
        {
            base.ExistsInDB = true;
        }

        public ESDmColSetting()
        {
        }
        /// <summary>
        /// GetAll builds rows with this: show is 1 for the full default set and 0 for keys appended
        /// to a stored layout, and sorting is always 0 there.
        /// </summary>
        public ESDmColSetting(string col, int userId, int order, int show, int sorting)
        {
            this.ColKey = col;
            this.UserId = userId;
            this.OrderNo = order;
            this.ShowCol = show;
            this.Sorting = sorting;
        }
    }

    public class ESDmColSettings : BOList<ESDmColSetting>
    {
        public ESDmColSettings()
        {
        }
    }
    #endregion

    #region ESDmColSettingRepo
    public class ESDmColSettingRepo : BOSet
    {
        /// <summary>
        /// The twelve known column keys in default display order; a key's position becomes its
        /// OrderNo when defaults are built.
        /// </summary>
        private List<string> allKeys = new List<string>()
        { "DOC_NAME","PATH_NAME","FILENAME_USER","CAXDOCTYPE","STATE"
        ,"VERSION","LOCAL_PATH","CHECKOUT_BY_NAME","CREATOR_NAME","CREATE_TIME","OPERATOR_NAME","OPERATE_TIME"};

        /// <summary>
        /// Must equal the number of entries in allKeys; GetAll treats any other final count as a
        /// broken layout and rebuilds the defaults.
        /// </summary>
        private const int ColCount = 12;

        public void Connect(CESTypeConnState st)
        {
            base.Connect(st, "", "");
        }

        internal void JoinTrans(BaseDBOperator dba)
        {
            base.JoinTrans(dba);
        }

        public ESDmColSettingRepo()
        {
            Init_();
        }

        public ESDmColSettingRepo(CESTypeConnState c)
        {
            Init_();
            Connect(c);
        }

        protected override void Init_()
        {
            base.SetMainTable("ES_DMCOL_SETTING", "", "", "", "ORDER_NO", "");

            base.AddFldInMain("COL_KEY", ESDataTypes.Varchar, "", "", 50, true, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("USER_ID", ESDataTypes.Int, "", "", 0, true, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("ORDER_NO", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("SHOW_COL", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
            base.AddFldInMain("Sorting", ESDataTypes.Int, "", "", 0, false, CESEnum_SysId.none, false, "", "", 0, false, true);
        }

        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }

        /// <summary>
        /// Writes one setting into buffer row index; Save calls it with consecutive indices so each
        /// list item becomes one row.
        /// </summary>
        private void SetMainFld(ESDmColSetting s, int index = 0)
        {
            base.MainTable.SetFldValue("COL_KEY", s.ColKey, index);
            base.MainTable.SetFldValue("USER_ID", s.UserId, index);
            base.MainTable.SetFldValue("ORDER_NO", s.OrderNo, index);
            base.MainTable.SetFldValue("SHOW_COL", s.ShowCol, index);
            base.MainTable.SetFldValue("Sorting", s.Sorting, index);
        }
        private ESDmColSetting CreateFromRecord(int index = 0)
        {
            ESDmColSetting s = new ESDmColSetting();
            s.ExistsInDB = true;

            s.ColKey = base.MainTable.GetFldValue<String>("COL_KEY", index);
            s.UserId = base.MainTable.GetFldValue<Int32>("USER_ID", index);
            s.OrderNo = base.MainTable.GetFldValue<Int32>("ORDER_NO", index);
            s.ShowCol = base.MainTable.GetFldValue<Int32>("SHOW_COL", index);
            s.Sorting = base.MainTable.GetFldValue<Int32>("Sorting", index);

            return s;
        }

        /// <summary>
        /// Builds a user's column layout and, on success, always returns exactly twelve items. With
        /// no stored rows, all defaults are shown in allKeys order. Otherwise stored rows are kept
        /// and missing keys are appended with show 0, each taking the current list size as OrderNo.
        /// If the total is then not twelve, the whole list is replaced with defaults. Null means
        /// the query failed.
        /// </summary>
        public ESDmColSettings GetAll(int userId)
        {
            base.ClearErr();
            base.ClearValuesAndFilter();

            base.MainTable.SetFilter("USER_ID", userId, "=");

            if (!base.GetList(true, false, "", false, "", "", false, false))
            {
                return null;
            }

            var rv = new ESDmColSettings();
            ESDmColSetting s = null;
            if (base.MainTable.RecordNum == 0)
            {
                for (int i = 0; i < allKeys.Count; i++)
                {
                    s = new ESDmColSetting(allKeys[i], userId, i, 1, 0);
                    rv.Add(s);
                }
            }
            else
            {
                for (int i = 0; i < base.MainTable.RecordNum; i++)
                {
                    s = CreateFromRecord(i);
                    rv.Add(s);
                }
                // Example: 10 stored rows covering 10 distinct known keys get the 2 missing keys
                // appended with OrderNo 10 and 11, giving 12.
                if (rv.Count < allKeys.Count)
                {
                    for (int i = 0; i < allKeys.Count; i++)
                    {
                        bool had = false;
                        foreach (var v in rv)
                        {
                            if (v.ColKey == allKeys[i])
                            {
                                had = true;
                                break;
                            }
                        }
                        if (!had)
                        {
                            s = new ESDmColSetting(allKeys[i], userId, rv.Count, 0, 0);
                            rv.Add(s);
                        }
                    }
                }
                // Catches layouts that appending cannot repair, e.g. 11 stored rows where one key
                // is unknown: the 2 missing known keys make 13 rows, so the list is reset. Twelve
                // stored rows are kept as they are even if one key is unknown.
                if (rv.Count != ColCount)
                {
                    rv.Clear();
                    for (int i = 0; i < allKeys.Count; i++)
                    {
                        s = new ESDmColSetting(allKeys[i], userId, i, 1, 0);
                        rv.Add(s);
                    }

                }
            }


            return rv;
        }

        /// <summary>
        /// Replaces a user's layout: inside one transaction every row of userId is deleted, then
        /// the list is written as new rows in list order. Each row carries the item's own UserId,
        /// so the list should hold items for userId.
        /// </summary>
        public bool Save(int userId, ESDmColSettings list)
        {
            bool isMainTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();
                base.BeginTrans(ref isMainTrans);

                // Delete runs its own BeginTrans and CommitTrans inside this transaction and
                // clears values and filters, so the buffers are filled only after it returns.
                if (!Delete(userId))
                {
                    return false;
                }

                for (int i = 0; i < list.Count; i++)
                {
                    SetMainFld(list[i], i);
                }

                // Add2DB inserts all buffered rows in one call; on failure the table's error text
                // is copied to this set.
                if (!base.MainTable.Add2DB())
                {
                    base.SetErr(base.MainTable.ErrInfo);
                    return false;
                }

                bool rv = base.CommitTrans(ref isMainTrans);
                if (!rv)
                {
                    return false;
                }

                return true;
            }
            catch (Exception ee)
            {
                base.SetErr("Error in ESDmColSettingRepo.Save: " + ee.Message);
                base.RollbackTrans(ref isMainTrans);
                return false;
            }
            finally
            {
                base.EndTrans(isMainTrans);
            }
        }

        /// <summary>
        /// Removes every stored column row of one user; it can run alone or inside the transaction
        /// of Save.
        /// </summary>
        public bool Delete(int userId)
        {
            bool isMainTrans = false;
            try
            {
                base.ClearErr();
                base.ClearValuesAndFilter();

                base.BeginTrans(ref isMainTrans);

                base.MainTable.SetFilter("USER_ID", userId, "=");
                if (!base.MainTable.Delete())
                {
                    base.SetErr(base.MainTable.ErrInfo);
                    return false;
                }

                bool rv = base.CommitTrans(ref isMainTrans);
                if (!rv)
                {
                    return false;
                }

                return true;
            }
            catch (Exception ee)
            {
                base.SetErr("Error in ESDmColSettingRepo.Delete: " + ee.Message);
                base.RollbackTrans(ref isMainTrans);
                return false;
            }
            finally
            {
                base.EndTrans(isMainTrans);
            }
        }
    }
    #endregion

    #region ESDmLog
    /// <summary>
    /// 日志。
    /// </summary>
    public class ESDmLog : ESDmBase
    {
        public string LogId;
        public string SesId;
        /// <summary>
        /// 操作描述。
        /// </summary>
        public string Desc;
        /// <summary>
        /// 操作用户。
        /// </summary>
        public int UserId;
        public string UserName;
        public string UserLogin;
        /// <summary>
        /// 操作时间
        /// </summary>
        public DateTime OpTime;
        /// <summary>
        /// 操作计算机.
        /// </summary>
        public string Computer;
        public string Ip;
        public int AppNo;
        public string FuncName;

        /// <summary>
        /// Each log starts with an empty detail list; the internal constructor adds exactly one
        /// detail.
        /// </summary>
        public ESDmLogDetails DetailList = new ESDmLogDetails();

        internal override void InitializeState()
        {
            base.ExistsInDB = true;
        }


        public ESDmLog()
        { 

        }

        /// <summary>
        /// Builds a log with one detail numbered 1 describing the object and operation. Identity,
        /// session, user, time, computer and application fields are set to empty, zero or
        /// DateTime.MinValue; only the description and function name come from the arguments.
        /// </summary>
        internal ESDmLog(string funcName,string desc,int objId, CESENUM_DMLOG_OBJTYPE objType
            , CESENUM_DMLOG_OPTYPE opType,string opSpec, int repositoryId,string path
            , string content = "", int docRevision = 0)
        {
            this.LogId = "";
            this.SesId = "";
            this.Desc = desc;
            this.UserId = 0;
            this.UserName = "";
            this.UserLogin = "";
            this.OpTime = DateTime.MinValue;
            this.Computer = "";
            this.Ip = "";
            this.AppNo = 0;
            this.FuncName = funcName;

            var detail = new ESDmLogDetail();
            detail.LogId = "";
            detail.LogNo = 1;
            detail.ObjectId = objId;
            detail.ObjectType = objType;
            detail.OpType = opType;
            detail.OpSpec = opSpec;
            detail.RepositoryId = repositoryId;
            detail.PathId = path;
            detail.Content = content;
            detail.DocRevision = docRevision;

            this.DetailList.Add(detail);
        }
    
    }

    /// <summary>
    /// 日志组.
    /// </summary>
    public class ESDmLogs : BOList<ESDmLog>
    {
    }
    #endregion

    #region ESDmLogDetail
    /// <summary>
    /// 日志。
    /// </summary>
    public class ESDmLogDetail : ESDmBase
    {
        /// <summary>
        /// 主日志
        /// </summary>
        public string LogId;
        /// <summary>
        /// 日志子号
        /// </summary>
        public int LogNo;
        /// <summary>
        /// 操作对象
        /// </summary>
        public int ObjectId;
        /// <summary>
        /// 对象类型
        /// </summary>
        public CESENUM_DMLOG_OBJTYPE ObjectType;
        /// <summary>
        /// 操作类型。
        /// </summary>
        public CESENUM_DMLOG_OPTYPE OpType;
        /// <summary>
        /// 操作的特定说明
        /// </summary>
        public string OpSpec;
        /// <summary>
        /// 仓库id。
        /// </summary>
        public int RepositoryId;
        /// <summary>
        /// 路径.
        /// </summary>
        public string PathId;

        /// <summary>
        /// 内容。
        /// </summary>
        public string Content;

        /// <summary>
        /// 文档版本。
        /// </summary>
        public int DocRevision;

        internal override void InitializeState()
        {
            base.ExistsInDB = true;
        }
    }

    public class ESDmLogDetails : BOList<ESDmLogDetail>
    {
        /// <summary>
        /// Appends a detail built from the arguments; unlike the ESDmLog constructor it sets
        /// neither LogId nor LogNo, so they keep their defaults of null and 0.
        /// </summary>
        internal void Add(int objId, CESENUM_DMLOG_OBJTYPE objType, CESENUM_DMLOG_OPTYPE opType
            , string opSpec, int repoId, string path, string content, int docRevision)
        {
            var detail = new ESDmLogDetail();
            detail.ObjectId = objId;
            detail.ObjectType = objType;
            detail.OpType = opType;
            detail.OpSpec = opSpec;
            detail.RepositoryId = repoId;
            detail.PathId = path;
            detail.Content = content;
            detail.DocRevision = docRevision;

            base.Add(detail);
        }
    }
    #endregion
