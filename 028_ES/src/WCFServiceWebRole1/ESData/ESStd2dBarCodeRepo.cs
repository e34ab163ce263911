/*
 * Maps a two-dimensional barcode standard between an ESStd2dBarCode object and three related
 * tables: a main row declared on ES_FillStd with the ES_v_Std2dBarcode view, a one-to-one
 * ES_2dBarcode settings row, and one-to-many ES_2dBarcodePart rows. Init_ declares that schema
 * once from the constructor. GetBO0_ turns a loaded main row and its matching part rows into an
 * object, and SetBO0_ does the reverse before Save writes inside a transaction. GetOne, GetAll and
 * GetByIds each clear the repo's shared table state, load, then call GetBO0_ per row. Import
 * builds an object from XML and goes through Save, and plain field holders for identifier data
 * close the file.
 */
using System;
using System.Linq;
using System.Xml;
using CLDBCommon;

namespace WCFServiceWebRole1.ESData
{
    /// <summary>
    /// Repository built on BOSet; one instance keeps its loaded values and filters between calls,
    /// so each public method resets them before working.
    /// </summary>
    public class ESStd2dBarCodeRepo : BOSet
    {
        #region ■■■ Constructor


        /// <summary>
        /// Data-reference helpers that Connect joins to the repo's database object; Save uses
        /// m_oSub on updates.
        /// </summary>
        ESDataRef m_oPub = new ESDataRef();
        ESDataRef m_oSub = new ESDataRef();

        protected override void Init_()
        {
            // Main-table fields that carry an extra trailing true (Path through BuiltInId) are
            // read back by GetBO0_, but SetBO0_ writes their editable ones to the ES_2dBarcode
            // sub-table instead, and never writes Path, ClassFullName, BuiltIn or BuiltInId.
            SetMainTable("ES_FillStd", "ES_v_Std2dBarcode", "", "", "", "");
            AddFldInMain("StdId", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInMain("StdName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_FillStd_StdName), "", 100, false);
            AddFldInMain("StdType", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("CreUId", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("CreUName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_FillStd_CreUName), "", 50, false);
            AddFldInMain("CreTime", ESDataTypes.eDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("UpdUId", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("UpdUName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_FillStd_UpdUName), "", 50, false);
            AddFldInMain("UpdTime", ESDataTypes.eDatetime, GetDisplayName(Enum_DispName.ES_FillStd_UpdTime), "", 0, false);
            AddFldInMain("OtherCanUpd", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);
            AddFldInMain("ClassId", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false);

            AddFldInMain("Path", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("ClassFullName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);

            AddFldInMain("PartNum", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("SplitChars", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("CodeType", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("PartsDesc", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("LogoFileName", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("LogoImgData", ESDataTypes.eBinary, "", "", 0, false, CESEnum_SysId.none, true);            
            
            AddFldInMain("PureBarcode", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("TextStyle", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("ErrorCorrectionLevel", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true); 
            AddFldInMain("ProtectiveStrip", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true); 
            AddFldInMain("WebUrl", ESDataTypes.eString, "", "", 0, false, CESEnum_SysId.none, true);
            
            AddFldInMain("BuiltIn", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true);
            AddFldInMain("BuiltInId", ESDataTypes.eInt, "", "", 0, false, CESEnum_SysId.none, true);

            // Alternate key over name and type; CheckExists relies on it through CheckUnique, so
            // the same StdName may exist under a different StdType.
            MainTable.AddAk("StdName,StdType");

            // Settings row, one per standard, joined by StdId with cascade on delete declared
            // below.
            AddSubTable("ES_2dBarcode", "", "", "", false, Enum_SaveAction.add_upd, Enum_RelaType.One2One);
            AddFldInSub("ES_2dBarcode", "StdId", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true);
            AddFldInSub("ES_2dBarcode", "PartNum", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "SplitChars", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 20, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "CodeType", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "PartsDesc", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "LogoFileName", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 256, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "LogoImgData", ESDataTypes.eBinary, "", "", 0, false);
            AddFldInSub("ES_2dBarcode", "UpdTime", ESDataTypes.eDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "PureBarcode", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "TextStyle", ESDataTypes.eString, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "ErrorCorrectionLevel", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "ProtectiveStrip", ESDataTypes.eInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false);
            AddFldInSub("ES_2dBarcode", "WebUrl", ESDataTypes.eString, "", "", 500, false);

            AddFk("ES_2dBarcode", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

            // Part rows, many per standard, each carrying its own PartId and an ordinal No.
            AddSubTable("ES_2dBarcodePart", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "StdId,No");
            AddFldInSub("ES_2dBarcodePart", "StdId", ESDataTypes.eInt, "", "", 0, true);
            AddFldInSub("ES_2dBarcodePart", "PartId", ESDataTypes.eInt, "", "", 0, true);
            AddFldInSub("ES_2dBarcodePart", "PartName", ESDataTypes.eString, "", "", 50, false);
            AddFldInSub("ES_2dBarcodePart", "No", ESDataTypes.eInt, "", "", 0, false);
            AddFldInSub("ES_2dBarcodePart", "BaseType", ESDataTypes.eInt, "", "", 0, false);
            AddFldInSub("ES_2dBarcodePart", "UpdTime", ESDataTypes.eDatetime, "", "", 0, false);
            AddFk("ES_2dBarcodePart", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);

            // These two tables get only a StdId link with cascade on delete; no fields are
            // declared for them, so this repo never loads or writes their rows.
            AddFk("ES_RTF_STD", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);
            AddFk("ES_RTF_IDBIND", "StdId", "StdId", Enum_DelAction.cascade, Enum_DelAction.none);
        }


        /// <summary>
        /// Builds an object from main row iRowNo. ExistsInDB is set true and Id_0 and Name_0
        /// snapshot the loaded key values, which SetBO0_ later passes as the old values when
        /// writing StdId and StdName.
        /// </summary>
        private ESStd2dBarCode GetBO0_(int iRowNo = 0)
        {
            ESStd2dBarCode oStd2BarCode = new ESStd2dBarCode();


            oStd2BarCode.ExistsInDB = true;
            oStd2BarCode.Id = MainTable.GetFldValue<int>("StdId", iRowNo);
            oStd2BarCode.Id_0 = oStd2BarCode.Id;
            oStd2BarCode.Name = MainTable.GetFldValue<string>("StdName", iRowNo);
            oStd2BarCode.Name_0 = oStd2BarCode.Name;
            
            oStd2BarCode.CreUid = MainTable.GetFldValue<int>("CreUId", iRowNo);
            oStd2BarCode.CreUName = MainTable.GetFldValue<string>("CreUName", iRowNo);
            oStd2BarCode.CreTime = MainTable.GetFldValue<DateTime>("CreTime", iRowNo);
            oStd2BarCode.UpdUid = MainTable.GetFldValue<int>("UpdUId", iRowNo);

            oStd2BarCode.UpdUName = MainTable.GetFldValue<string>("UpdUName", iRowNo);
            oStd2BarCode.UpdTime = MainTable.GetFldValue<DateTime>("UpdTime", iRowNo);
            // Flags are stored as integers and only an exact 1 becomes true; a stored 2 or a null
            // read as 0 both give false.
            oStd2BarCode.OtherCanDesign = (MainTable.GetFldValue<int>("OtherCanUpd", iRowNo) == 1) ? true : false;
            oStd2BarCode.ClassId = MainTable.GetFldValue<int>("ClassId", iRowNo);
            oStd2BarCode.ClassFullName = MainTable.GetFldValue<string>("ClassFullName", iRowNo);
            oStd2BarCode.PartNum = MainTable.GetFldValue<int>("PartNum", iRowNo);
            oStd2BarCode.SplitChars = MainTable.GetFldValue<string>("SplitChars", iRowNo);
            oStd2BarCode.CodeType = (CESEnum_CodeType)MainTable.GetFldValue<int>("CodeType", iRowNo);
            oStd2BarCode.PartsDesc = MainTable.GetFldValue<string>("PartsDesc", iRowNo);
            oStd2BarCode.LogoName = MainTable.GetFldValue<string>("LogoFileName", iRowNo);
            if (!string.IsNullOrEmpty(oStd2BarCode.LogoName))
            {
                // The logo is read only when a logo file name is stored. Its source value becomes
                // LogoPath, meaning the image location under SourceFilePath.
                string logo = MainTable.GetFldSource("LogoImgData", iRowNo).ToString();
                if (!string.IsNullOrEmpty(logo))
                {
                    oStd2BarCode.LogoPath = logo;
                }
            }
            oStd2BarCode.PureBarcode = (MainTable.GetFldValue<int>("PureBarcode", iRowNo) == 1) ? true : false;
            oStd2BarCode.TextStyle = MainTable.GetFldValue<string>("TextStyle", iRowNo);
            oStd2BarCode.ErrorCorrectionLevel = (CESEnum_ErrorCorrectionLevel)MainTable.GetFldValue<int>("ErrorCorrectionLevel", iRowNo);
            oStd2BarCode.ProtectiveStrip = (MainTable.GetFldValue<int>("ProtectiveStrip", iRowNo) == 1) ? true : false;
            oStd2BarCode.BuiltIn = (MainTable.GetFldValue<int>("BuiltIn", iRowNo) == 1) ? true : false;
            oStd2BarCode.BuiltInId = MainTable.GetFldValue<int>("BuiltInId", iRowNo);
            oStd2BarCode.WebUrl = MainTable.GetFldValue<string>("WebUrl", iRowNo);

            // The part sub-table may hold parts of many standards at once (GetAll and GetByIds
            // load lists), so rows are filtered by StdId and iPos counts only the kept ones from
            // 0.
            BOTable oSubTable = null;
            oSubTable = SubTable("ES_2dBarcodePart");
            CESType_2dBarCodePart part = null;
            int iPos = -1;
            for (int i = 0; i < oSubTable.RecordNum; i++)
            {
                if (oSubTable.GetFldValue<int>("StdId", i) != oStd2BarCode.Id)
                {
                    continue;
                }
                part = new CESType_2dBarCodePart();
                part.PartId = oSubTable.GetFldValue<int>("PartId", i);
                part.PartName = oSubTable.GetFldValue<string>("PartName", i);
                part.No = oSubTable.GetFldValue<int>("No", i);
                part.BaseType = (CESEnum_BaseType)oSubTable.GetFldValue<int>("BaseType", i);
                // PartIdSeed is raised to the largest PartId seen, so SetBO0_ numbers new parts
                // after it; parts 3, 7 and 5 leave the seed at 7 when it started lower.
                if (part.PartId > oStd2BarCode.PartIdSeed)
                {
                    oStd2BarCode.PartIdSeed = part.PartId;
                }
                iPos++;
                oStd2BarCode.SetPart(part,iPos);
            }
            return oStd2BarCode;
        }


        /// <summary>
        /// Writes the object into row 0 of each table after ClearValues, so any previously loaded
        /// rows are discarded first.
        /// </summary>
        private void SetBO0_(ESStd2dBarCode oStdBarCode)
        {
            ClearValues();

            int i = 0;
            // Id and Name are written with their loaded snapshots as old values; StdType passes
            // the same value in both places.
            MainTable.SetFldValue("StdId", oStdBarCode.Id, oStdBarCode.Id_0, i);
            MainTable.SetFldValue("StdName", oStdBarCode.Name, oStdBarCode.Name_0, i);
            MainTable.SetFldValue("StdType", oStdBarCode.StdType, oStdBarCode.StdType, i);
            MainTable.SetFldValue("CreUId", oStdBarCode.CreUid);
            MainTable.SetFldValue("CreUName", oStdBarCode.CreUName);
            MainTable.SetFldValue("CreTime", oStdBarCode.CreTime);
            MainTable.SetFldValue("UpdUId", oStdBarCode.UpdUid);
            MainTable.SetFldValue("UpdUName", oStdBarCode.UpdUName);
            MainTable.SetFldValue("UpdTime", oStdBarCode.UpdTime);
            MainTable.SetFldValue("OtherCanUpd", oStdBarCode.OtherCanDesign ? 1 : 0);
            MainTable.SetFldValue("ClassId", oStdBarCode.ClassId);

            BOTable oSubTable = null;

            oSubTable = SubTable("ES_2dBarcode");
            oSubTable.SetFldValue("StdId", oStdBarCode.Id, oStdBarCode.Id_0, i);
            oSubTable.SetFldValue("PartNum", oStdBarCode.PartNum);
            oSubTable.SetFldValue("SplitChars", oStdBarCode.SplitChars);
            oSubTable.SetFldValue("CodeType", oStdBarCode.CodeType);
            oSubTable.SetFldValue("PartsDesc", oStdBarCode.PartsDesc);
            oSubTable.SetFldValue("LogoFileName", oStdBarCode.LogoName);
            // The logo goes in as an empty value with LogoPath as its source, mirroring GetBO0_,
            // which reads it back through GetFldSource.
            oSubTable.SetFldValue("LogoImgData", "", 0, false, oStdBarCode.LogoPath);
            oSubTable.SetFldValue("PureBarcode", oStdBarCode.PureBarcode?1:0);
            oSubTable.SetFldValue("TextStyle", oStdBarCode.TextStyle);
            oSubTable.SetFldValue("ErrorCorrectionLevel", (int)oStdBarCode.ErrorCorrectionLevel);
            oSubTable.SetFldValue("ProtectiveStrip", oStdBarCode.ProtectiveStrip?1:0);
            oSubTable.SetFldValue("WebUrl", oStdBarCode.WebUrl);

            oSubTable = SubTable("ES_2dBarcodePart");
            CESType_2dBarCodePart part = null;
            int iPartId;
            // Part numbers are shifted so the smallest No becomes 1 while gaps and order are kept:
            // Nos 3, 5, 4 give MinOldNo 3 and iNoBase -2, stored as 1, 3, 2. With PartNum 0
            // neither loop runs and iNoBase is never used.
            int iNoBase = 0;
            int MinOldNo=int.MaxValue;
            for (int i2 = 0; i2 < oStdBarCode.PartNum; i2++)
                MinOldNo = Math.Min(MinOldNo, oStdBarCode.Getpart(i2).No);
            iNoBase = 1 - MinOldNo;
            // The row counter i is reused here; it was 0 for the main and settings rows and now
            // indexes part rows.
            for (i = 0; i < oStdBarCode.PartNum; i++)
            {
                part = oStdBarCode.Getpart(i);
                oSubTable.SetFldValue("StdId", oStdBarCode.Id, i);
                iPartId = part.PartId;
                // A PartId of 0 marks a new part; it takes the next seed value, so with seed 7 two
                // new parts get 8 and 9, and the seed stays advanced on the object.
                if (iPartId==0)
                {
                    oStdBarCode.PartIdSeed++;
                    iPartId = oStdBarCode.PartIdSeed;
                }
                oSubTable.SetFldValue("PartId", iPartId, i);
                oSubTable.SetFldValue("PartName", part.PartName, i);
                oSubTable.SetFldValue("No", part.No + iNoBase, i);
                oSubTable.SetFldValue("BaseType", part.BaseType, i);
            }
            
        }


        #endregion

        #region ■■■ Public

        /// <summary>
        /// Declares the schema immediately, so the repo is ready for Connect and loading.
        /// </summary>
        public ESStd2dBarCodeRepo()
        {
            Init_();
        }

        /// <summary>
        /// After the base connection, both data-reference helpers join m_oDba so their work runs
        /// inside this repo's transactions.
        /// </summary>
        public void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
        {
            base.Connect(st, otherDB, "");
            m_oPub.JoinTrans(m_oDba);
            m_oSub.JoinTrans(m_oDba);
        }

        #endregion

        #region ■■■ Save
        
        /// <summary>
        /// Takes the object by ref because a new Id is assigned to it and RefreshByDB_ runs on it
        /// after a successful commit.
        /// </summary>
        public bool Save(ref ESStd2dBarCode oStd)
        {
            bool transOk = false;

            try
            {
                ESType_RuleRelation relation = new ESType_RuleRelation();

                // An object counts as new when it has no Id or was never loaded; a preset Id with
                // ExistsInDB false is inserted under that Id, and a sequence Id is drawn only when
                // Id is 0.
                bool bAdd = oStd.Id == 0 || !oStd.ExistsInDB;
                if (bAdd)
                {
                    if (oStd.Id == 0)
                    {
                        int iId = DBHelper.GetSysId(m_oDba, CESEnum_SysId.SysIdStdId);
                        oStd.Id = iId;
                    }
                }
                
                // Normalising, class checking and designer refresh all run before SetBO0_, so the
                // tables receive the adjusted values.
                oStd.SplitChars = oStd.MakeSymbolCharsSpec(oStd.SplitChars);
                oStd.CheckClassIdValid();
                oStd.RefreshDesigner_(m_oConnState);

                SetBO0_(oStd);

                // The tables are filled before BeginTrans; transOk is passed by ref so that the
                // finally block hands EndTrans its final state on every path, including early
                // returns and exceptions.
                BeginTrans(ref transOk);

                bool bSaveMain = false;
                if (bAdd)
                {
                    bSaveMain = Add();
                }
                else
                {
                    bSaveMain = Update();
                    // On update the fill-standard reference is set by StdId as text; if that
                    // fails, its error is copied and false returned before any commit.
                    if (!m_oSub.SetDataRef(Enum_DataRef_RefType.eRefInFillStd, oStd.Id.ToString()))
                    {
                        SetErr(m_oSub.ErrInfo);
                        return false;
                    }
                }
 
                if (!bSaveMain) return false;
                // RefreshByDB_ runs only when the commit succeeds.
                bSaveMain = CommitTrans(ref transOk);
                if (bSaveMain)
                {
                    oStd.RefreshByDB_();
                }
                return bSaveMain;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESStd2BarCode.Save: " + ex.Message);
                return false;
            }
            finally
            {
                EndTrans(transOk);                
            }
        }
        

        /// <summary>
        /// Clearing Id and ExistsInDB sends Save down the add path with a fresh sequence Id; the
        /// passed object itself is changed and ends with the new Id.
        /// </summary>
        public bool SaveAs(ESStd2dBarCode x)
        {
            x.ExistsInDB = false;
            x.Id = 0;
            return Save(ref x);
        }




        #endregion

        #region +++ Main/Sub table methods
        /// <summary>
        /// Returns null when the load fails or no row matches StdId; otherwise row 0 becomes the
        /// object.
        /// </summary>
        public ESStd2dBarCode GetOne(int id)
        {
            ESStd2dBarCode oStd = null;

            ClearValuesAndFilter();
            MainTable.SetFilter("StdId", id);

            // Images are unpacked into the working directory, so it must exist before it is set as
            // SourceFilePath.
            string unZipPath = DBHelper.GetKKWkDir(m_oConnState, "");
            if (!string.IsNullOrEmpty(unZipPath))
            {
                if (!System.IO.Directory.Exists(unZipPath))
                    System.IO.Directory.CreateDirectory(unZipPath);
                MainTable.SourceFilePath = unZipPath;
            }

            if (!GetOne(false, "", "", true)) return null;
            if (MainTable.RecordNum <= 0) return null;

            oStd = GetBO0_(0);
            return oStd;
        }


        /// <summary>
        /// Same flow keyed by StdName; if the name matches several rows only row 0 is returned.
        /// </summary>
        public ESStd2dBarCode GetOne(string name)
        {
            ESStd2dBarCode oStd = null;

            ClearValuesAndFilter();
            MainTable.SetFilter("StdName", name);

            string unZipPath = DBHelper.GetKKWkDir(m_oConnState, "");
            if (!string.IsNullOrEmpty(unZipPath))
            {
                if (!System.IO.Directory.Exists(unZipPath))
                    System.IO.Directory.CreateDirectory(unZipPath);
                MainTable.SourceFilePath = unZipPath;
            }

            bool bRet = GetOne(false, "", "", true);
            if (!bRet) return null;

            if (MainTable.RecordNum <= 0) return null;

            oStd = GetBO0_(0);
            return oStd;
        }


        /// <summary>
        /// Only the filter is cleared before the StdId filter is set; the delete and commit run
        /// inside one transaction, and EndTrans gets transOk on every path.
        /// </summary>
        public bool Delete(int id)
        {
            bool transOk = false;

            try
            {
                ClearFilter();
                MainTable.SetFilter("StdId", id);
                BeginTrans(ref transOk);

                if (!Delete(true, false, true)) return false;

                bool bRet = CommitTrans(ref transOk);
                return bRet;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESStd2BarCode.Delete: " + ex.Message);
                return false;
            }
            finally
            {
                EndTrans(transOk);
            }

        }



        #endregion

        #region +++ common plat style APIs

        /// <summary>
        /// Returns true when the name is free for 2D barcode standards; on a clash msg receives the
        /// table's error text. With a nonzero id the existing record is loaded first, so the
        /// checked row carries that record's loaded values with only name and type replaced.
        /// </summary>
        public bool CheckExists(string name, ref string msg, int id=0)
        {
            ClearValues();

            if (id != 0)
            {
                GetOne(id);
            }
            MainTable.SetFldValue("StdName", name);
            MainTable.SetFldValue("StdType", (int)CESEnum_StdType.std2dBarcode);
     
            bool bRet = MainTable.CheckUnique(0, false);
            if (!bRet) msg = MainTable.ErrDescription;

            return bRet;
        }


        /// <summary>
        /// Returns the Id of an existing standard with the same name without reading the XML;
        /// otherwise builds one from the element's attributes, saves it and returns the new Id,
        /// raising ThrowError with the stored error if Save fails.
        /// </summary>
        internal int GetIdForImport(XmlElement oEl, string OkkPath, string StdName)
        {
            ESStd2dBarCode oStd = GetOne(StdName);
            if (oStd != null)
            {
                return oStd.Id;
            }
            oStd = new ESStd2dBarCode();


            oStd.Name = Pubfunc.getNodeAttr(oEl, "Name");
            oStd.OtherCanDesign = Pubfunc.getNodeAttr(oEl, "otherCanDesign", 0) == 1;
            oStd.PartNum = Pubfunc.getNodeAttr(oEl, "PartNum", 0);
            oStd.SplitChars = Pubfunc.getNodeAttr(oEl, "SplitChars");
            oStd.CodeType = (CESEnum_CodeType)Pubfunc.getNodeAttr(oEl, "CodeType", 0);
            oStd.PartsDesc = Pubfunc.getNodeAttr(oEl, "PartsDesc");
            oStd.LogoName = Pubfunc.getNodeAttr(oEl, "LogoName");
            // The exported logo path is relative and is joined by plain string concatenation, so
            // OkkPath must already end with a separator.
            oStd.LogoPath = Pubfunc.getNodeAttr(oEl, "LogoExportPath");
            if (!string.IsNullOrEmpty(oStd.LogoPath))
            {
                oStd.LogoPath = OkkPath + oStd.LogoPath;
            }
            oStd.ClassFullName = Pubfunc.getNodeAttr(oEl, "classFullName");
            if (!string.IsNullOrEmpty(oStd.ClassFullName))
            {
                ESStdClassRepo oClassRepo = new ESStdClassRepo();
                oClassRepo.Connect(m_oConnState);
                oStd.ClassId = oClassRepo.GetIdByFullName(oStd.ClassFullName, CESEnum_StdType.std2dBarcode);
            }

            oStd.PureBarcode = Pubfunc.getNodeAttr(oEl, "PureBarcode", 0) == 1;
            oStd.TextStyle = Pubfunc.getNodeAttr(oEl, "TextStyle");
            // ErrorCorrectionLevel defaults to 1 when the attribute is absent, while the other
            // numeric attributes default to 0.
            oStd.ErrorCorrectionLevel = (CESEnum_ErrorCorrectionLevel)Pubfunc.getNodeAttr(oEl, "ErrorCorrectionLevel", 1);
            oStd.ProtectiveStrip = Pubfunc.getNodeAttr(oEl, "ProtectiveStrip", 0) == 1;

            // Parts come from the StdParts child in document order. Imported PartIds are kept, a 0
            // gets a new Id at save, and No values are rebased to start at 1 by SetBO0_.
            XmlElement StdParts = (XmlElement)oEl.SelectSingleNode("StdParts");
      
            CESType_2dBarCodePart part = null;
            int iPos = 0;
            foreach (XmlElement oPartEl in StdParts.ChildNodes)
            {
                part = new CESType_2dBarCodePart();
                part.PartId = Pubfunc.getNodeAttr(oPartEl, "PartId", 0);
                part.PartName = Pubfunc.getNodeAttr(oPartEl, "PartName");
                part.No = Pubfunc.getNodeAttr(oPartEl, "No", 0);
                part.BaseType = (CESEnum_BaseType)Pubfunc.getNodeAttr(oPartEl, "BaseType", 0);
                oStd.SetPart(part, iPos);
                iPos++;
            }

            if (!Save(ref oStd))
            {
                ThrowError(ErrInfo);
            }

            return oStd.Id;
        }

        /// <summary>
        /// Returns null on failure, with the error recorded. The first query loads shared standards
        /// (OtherCanUpd 1); when DesignerId is set, a second query switches the filter to
        /// non-shared standards created by that designer, and the loop reads MainTable as it stands
        /// after both calls.
        /// </summary>
        public ESStd2dBarCodes GetAll(CESType_FilterDropdown filter)
        {
            try
            {
                ESStd2dBarCodes oList2dBarCode = new ESStd2dBarCodes();
                ESStd2dBarCode oStd = null;

                ClearValuesAndFilter();
                
                if(filter.ClassId!=0)
                    MainTable.SetFilter("Path", string.Format("%.{0}.%",filter.ClassId), "like");

                string unZipPath = DBHelper.GetKKWkDir(m_oConnState, "");
                if (!string.IsNullOrEmpty(unZipPath))
                {
                    if (!System.IO.Directory.Exists(unZipPath))
                        System.IO.Directory.CreateDirectory(unZipPath);
                    MainTable.SourceFilePath = unZipPath;
                }

                MainTable.SetFilter("OtherCanUpd", 1);

                if (!GetList(true, false, "", true, "", "", false, false)) return null;        



                if (filter.DesignerId != 0)
                {
                    MainTable.SetFilter("OtherCanUpd", 0);
                    MainTable.SetFilter("CreUId", filter.DesignerId);
                    bool withOwn = true;
                    if (!GetList(true, withOwn, "", withOwn, "", "", false, false)) return null;
                }
                for (int i = 0; i < MainTable.RecordNum; i++)
                {
                    oStd = GetBO0_(i);
                    // The list is keyed by standard name.
                    oList2dBarCode.Add(oStd.Name, oStd);
                }
                return oList2dBarCode;
            }
            catch (Exception ex)
            {
                SetErr("Error in ESStd2dBarCodeRepo.GetAll: " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Ids arrive as a comma list: "4,9,12" sets an "in" filter on 4, then adds 9 and 12. An
        /// empty or null string sets no filter, so every standard is loaded. int.Parse accepts
        /// surrounding spaces, but a non-numeric entry throws FormatException, which is not caught
        /// here.
        /// </summary>
        internal ESStd2dBarCodes GetByIds(string ids)
        {
            ClearValuesAndFilter();
            ESStd2dBarCodes oList2dBarCode = new ESStd2dBarCodes();
            ESStd2dBarCode oStd = null;
            if (!string.IsNullOrEmpty(ids))
            {
                string[] ids_ = ids.Split(',');
                MainTable.SetFilter("StdId", int.Parse(ids_[0]), "in");
                for (int oStd_ = 1; oStd_ < ids_.Length; oStd_++)
                {
                    MainTable.AddValue2Filter("StdId", int.Parse(ids_[oStd_]));
                }
            }
            if (!GetList(true, false, "", false, "", "ES_2dBarcodePart", false)) return null;

            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                oStd = GetBO0_(i);
                // Unlike GetAll, each entry is added with its Id as well as its name.
                oList2dBarCode.Add(oStd.Name, oStd, oStd.Id);
            }
            return oList2dBarCode;
        }
        #endregion
    }
    /// <summary>
    /// Field-only types follow; they have no logic, and each field starts at its type's default,
    /// such as null strings, 0 integers and DateTime.MinValue.
    /// </summary>
    public class CESType_IdPart
    {
        public CESEnum_IdPartType PartType;
        public string FixText;
        public CESEnum_IdSysVar SysVar;
        public CESEnum_YmdStyle YmdStyle;
        public int NumLen;
        public int PartId;
    }
    public class CESType_IdRec
    {
        public int StdId;
        public string Prefix;
        public string Postfix;
        public int MaxNum;
        public string MaxNumTxt;
        public string NextNumTxt;
        public DateTime GenDate;
    }
    public class CESType_IdUsed
    {
        public string TheId;
        public int StdId;
        public string SesId;
        public string RcId;
        public string WiId;
        public int State;
        public string Prefix_1;
        public DateTime Ymd;
        public int Yy;
        public int Mm;
        public int Dd;
        public string Prefix;
    }
    public class CESType_IdDel
    {
        public int StdId;
        public string TheId;
        public string Prefix;
        public string Prefix_1;
        public DateTime Ymd;
        public int Yy;
        public int Mm;
        public int Dd;
        public string RcId;
    }
}
