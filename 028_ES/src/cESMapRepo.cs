/*
 * Stores and loads function maps through the cBORepo sub-table mechanism. Each map is a base
 * object extended with a one-row map record, a set of nodes and a set of lines between nodes.
 * Init_ declares the three sub-tables and their delete links. The Set methods copy a cESMap into
 * those tables before the base Add or Update writes them, and GetOne loads the tables before
 * GetRepoInfo, GetNode and GetLine rebuild the object. The spec text is stored SM4-encrypted, and
 * images are moved into the work directory on load, with their paths written into the spec XML
 * held in m_XMLDoc. MakeParam separately expands placeholders and MD5/BASE64 calls in a text.
 */
using System;
using System.Data;
using System.IO;
using System.Xml;
using System.Collections.Generic;
using CLDBCommon;

public class cESMapRepo : cBORepo
{
    /// <summary>
    /// Shared by the load path: GetRepoInfo loads the decrypted spec here, then edits and
    /// re-serialises it while reading the nodes, so the spec and its node image paths must be
    /// handled within that one call.
    /// </summary>
    XmlDocument m_XMLDoc = new XmlDocument();
    #region Protected methods
    /// <summary>
    /// Declares the schema that every other method relies on. The base schema is set up first, then
    /// the three sub-tables are added, then their foreign keys.
    /// </summary>
    protected override void Init_()
    {
        base.Init_();
        //Extend Table for mapInfo
        AddSubTable("ES_FuncMap", "", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2One, "", "");
        AddFldInSub("ES_FuncMap", "mapId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "mapName", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "mapSpec", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "builtIn", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "BGImg", CLDBCommon.ESDataTypes.dtImage, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "BGColor", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "UpdTime", CLDBCommon.ESDataTypes.dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_FuncMap", "BGImgLayout", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFk("ES_FuncMap", "ObjId", "mapId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // Nodes are one-to-many per map and are read through the ES_v_BOMapNode view. objName and
        // BannerObjName differ from the other fields by one flag; SetNode never writes them, but
        // GetNode reads them.
        AddSubTable("ES_MapNode", "ES_v_BOMapNode", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_MapNode", "nodeId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "nodeName", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 4000, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "mapId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "objId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "pic", CLDBCommon.ESDataTypes.dtImage, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "op", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "bannerObjId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "runProg", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "toUrl", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "graNodeKey", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "objName", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "BannerObjName", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "UpdTime", CLDBCommon.ESDataTypes.dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapNode", "Params", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 500, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFk("ES_FuncMap", "ES_MapNode", "mapId", "mapId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);

        // Lines are read through ES_v_LineAndMapNode. startNodeKey and endNodeKey carry the same
        // flag as the node names and are only read back by GetLine; the stored line holds node
        // ids, not keys.
        AddSubTable("ES_MapLine", "ES_v_LineAndMapNode", "", "", true, BOSet.Enum_SaveAction.add_upd, BOSet.Enum_RelaType.One2Many, "", "");
        AddFldInSub("ES_MapLine", "mapId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "lineKey", CLDBCommon.ESDataTypes.dtNVarchar, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 50, true, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "startNodeId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "endNodeId", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "style", CLDBCommon.ESDataTypes.dtInt, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "startNodeKey", CLDBCommon.ESDataTypes.dtNVarchar, "", "", 50, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "endNodeKey", CLDBCommon.ESDataTypes.dtNVarchar, "", "", 50, false, CESEnum_SysId.none, true, "", true, "", false, false, false, false);
        AddFldInSub("ES_MapLine", "UpdTime", CLDBCommon.ESDataTypes.dtDatetime, GetDisplayName(Enum_DispName.ES_HomeInfo_Id), "", 0, false, CESEnum_SysId.none, false, "", true, "", false, false, false, false);

        AddFk("ES_FuncMap", "ES_MapLine", "mapId", "mapId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
    }

    /// <summary>
    /// Fills the main table from the base object, then the map, node and line sub-tables, ready for
    /// the base Add or Update.
    /// </summary>
    private void SetRepo(ref cESMap b)
    {
        _SetBO0(ref b.BaseObj, true, true);
        SetRepoInfo(b);
    }
    /// <summary>
    /// Same as SetRepo, but it writes only the map id and name, leaving the nodes, lines, images
    /// and spec untouched.
    /// </summary>
    private void SetRepoShort(ref cESMap b)
    {
        _SetBO0(ref b.BaseObj, true, true);
        SetRepoInfoShort(b);
    }
    /// <summary>
    /// Writes the map row at pos, then one node row and one line row per list entry, at positions
    /// 0..Count-1. Nodes must be written before lines, because SetNode gives each node a new
    /// NodeId, and the line loop then copies those new ids into StartNodeId and EndNodeId.
    /// </summary>
    private void SetRepoInfo(cESMap b, int pos = 0)
    {
        BOTable maptable = SubTable("ES_FuncMap");

        // The map id always follows the base object's ObjId, which is the other end of the ObjId =
        // mapId link declared in Init_.
        b.MapId = b.BaseObj.ObjId;
        maptable.SetFldValue("mapId", b.MapId, b.OrgMapId, pos);
        maptable.SetFldValue("mapName", b.MapName, pos, false);
        maptable.SetFldValue("BGColor", b.BGColor, pos, false);
        maptable.SetFldValue("BGImg", b.BGImg, pos, false);
        // The path goes into the field value, and the file itself is attached as a blob only when
        // a path is present.
        if (!string.IsNullOrEmpty(b.BGImg))
        {
            maptable.SetFldBlob("BGImg", b.BGImg, pos);
        }
        maptable.SetFldValue("BGImgLayout", (int)b.BGImgLayout, pos, false);
        string mapspec = b.MapSpec;
        // The spec is stored only in encrypted form; GetRepoInfo reverses this with DecryptSM4 and
        // the same key.
        mapspec = DBHelper.EncryptSM4(mapspec, "SM4_KEY_PLACEHOLDER");
        maptable.SetFldValue("mapSpec", mapspec, pos, false);
        for (int i = 0; i < b.Nodes.Count; i++)
        {
            SetNode(b.MapId, b.Nodes[i], i);
        }
        for (int i = 0; i < b.Lines.Count; i++)
        {
            b.Lines[i].MapId = b.BaseObj.ObjId;
            cESMapNode mapNode;
            cESLine line = b.Lines[i];
            // Resolves the line's endpoint keys to ids by scanning all nodes. If several nodes
            // share a key, the last one wins; if none matches, the id keeps whatever value the
            // line already had.
            for (int j = 0; j < b.Nodes.Count; j++)
            {
                mapNode = b.Nodes[j];

                if (mapNode.GraNodeKey == line.StartNodeKey)
                {
                    line.StartNodeId = mapNode.NodeId;
                }
                if (mapNode.GraNodeKey == line.EndNodeKey)
                {
                    line.EndNodeId = mapNode.NodeId;
                }
            }
            SetLine(line, i);
        }
    }
    private void SetRepoInfoShort(cESMap map, int pos = 0)
    {
        BOTable maptable = SubTable("ES_FuncMap");

        maptable.SetFldValue("mapId", map.MapId, map.OrgMapId, pos);
        maptable.SetFldValue("mapName", map.MapName, pos, false);
    }
    /// <summary>
    /// Each call draws a new id from DBHelper.GetSysId and overwrites mapNode.NodeId before
    /// writing. The caller's node object therefore changes, even on an update.
    /// </summary>
    private void SetNode(int mapId, cESMapNode mapNode, int pos = 0)
    {
        BOTable nodetable = SubTable("ES_MapNode");
        int sysId = DBHelper.GetSysId(m_oConnState, CESEnum_SysId.SysIdTId, 1, "");
        mapNode.NodeId = sysId;

        nodetable.SetFldValue("mapId", mapId, pos, false);
        // This overload also passes orgNodeId, the id the node was loaded with, alongside the new
        // one.
        nodetable.SetFldValue("nodeId", mapNode.NodeId, mapNode.orgNodeId, pos);
        nodetable.SetFldValue("nodeName", mapNode.NodeName, pos, false);
        nodetable.SetFldValue("op", mapNode.Op, pos, false);
        nodetable.SetFldValue("objId", mapNode.ObjId, pos, false);
        nodetable.SetFldValue("bannerObjId", mapNode.BannerObjId, pos, false);
        nodetable.SetFldValue("runProg", mapNode.RunProg, pos, false);
        nodetable.SetFldValue("toUrl", mapNode.ToUrl, pos, false);
        nodetable.SetFldValue("graNodeKey", mapNode.GraNodeKey, pos, false);
        nodetable.SetFldValue("Params", mapNode.Params, pos, false);
        // The image is attached only when a file path is set; otherwise the pic field is left as
        // it is.
        if (!string.IsNullOrEmpty(mapNode.PicPath))
        {
            nodetable.SetFldBlob("pic", mapNode.PicPath, pos);
        }
    }
    /// <summary>
    /// Writes the stored columns only. The endpoint keys are not saved, so StartNodeId and
    /// EndNodeId must already have been resolved by SetRepoInfo.
    /// </summary>
    private void SetLine(cESLine line, int pos = 0)
    {
        BOTable linetable = SubTable("ES_MapLine");

        linetable.SetFldValue("mapId", line.MapId, pos, false);
        linetable.SetFldValue("lineKey", line.LineKey, pos, false);
        linetable.SetFldValue("startNodeId", line.StartNodeId, pos, false);
        linetable.SetFldValue("endNodeId", line.EndNodeId, pos, false);
        linetable.SetFldValue("style", line.Style, pos, false);
    }
    /// <summary>
    /// Rebuilds a cESMap from the tables loaded by GetOne's base GetOne call. The base object, map
    /// row and spec are read first, then every node row and every line row. ExistsInDB is set, and
    /// OrgMapId records the loaded id for a later update.
    /// </summary>
    private cESMap GetRepoInfo(int pos = 0)
    {
        cESMap map = new cESMap();
        _GetBO0(ref map.BaseObj, 0, true, true);

        BOTable mapTable = SubTable("ES_FuncMap");
        map.ExistsInDB = true;

        map.MapId = mapTable.GetFldValue<int>("mapId", pos);
        map.OrgMapId = map.MapId;
        map.MapName = mapTable.GetFldValue<string>("mapName", pos);
        map.BGColor = mapTable.GetFldValue<int>("BGColor", pos);

        map.BGImg = mapTable.GetFldSource("BGImg", pos);
        string currentDir, mapSpec;
        cESMapNode node;
        XmlNode xn;
        // GetFldSource returns a file path for the blob. That file is moved to the work directory
        // as MapBG_<mapId>, after any earlier file of that name is deleted, and the map then
        // points at the moved file.
        if (!string.IsNullOrEmpty(map.BGImg))
        {
            currentDir = DBHelper.GetKKWkDir(m_oConnState) + Path.DirectorySeparatorChar + "MapBG_" + map.MapId;

            File.Delete(currentDir);
            File.Move(map.BGImg, currentDir);
            map.BGImg = currentDir;
        }
        map.BGImgLayout = (CESEnum_BGImgLayout)(mapTable.GetFldValue<int>("BGImgLayout", pos));
        mapSpec = mapTable.GetFldValue<string>("mapSpec", pos);
        // Decrypts, then parses into m_XMLDoc and normalises to the root element's XML. If either
        // string is empty, nothing is parsed and MapSpec is left unset, which also makes the node
        // loop below skip its XML edits.
        if (!string.IsNullOrEmpty(mapSpec))
        {
            mapSpec = DBHelper.DecryptSM4(mapSpec, "SM4_KEY_PLACEHOLDER");
            if (!string.IsNullOrEmpty(mapSpec))
            {
                m_XMLDoc.LoadXml(mapSpec);
                map.MapSpec = m_XMLDoc.DocumentElement.OuterXml;
            }

        }
        // Any nonzero stored value counts as built in.
        map.BuiltIn = mapTable.GetFldValue<int>("builtIn", pos) == 0 ? false : true;
        for (int i = 0; i < SubTable("ES_MapNode").RecordNum; i++)
        {
            node = GetNode(map.MapId, i);
            if (!string.IsNullOrEmpty(map.MapSpec))
            {
                // Finds the shape whose key attribute equals the node's graphic key, and sets its
                // imgPath to the node's moved image file so the spec points at local copies.
                xn = m_XMLDoc.SelectSingleNode(string.Format("//shapes/shape[@key='{0}']", node.GraNodeKey));
                if (xn != null)
                {
                    ((XmlElement)xn).SetAttribute("imgPath", node.PicPath);
                }
            }
            // Nodes are added under their graphic key, so each node row needs a distinct
            // graNodeKey.
            map.Nodes.Add(node.GraNodeKey, node);
        }
        // Re-serialises after all the edits so that MapSpec includes the imgPath attributes.
        if (!string.IsNullOrEmpty(map.MapSpec))
        {
            map.MapSpec = m_XMLDoc.DocumentElement.OuterXml;
        }
        for (int i = 0; i < SubTable("ES_MapLine").RecordNum; i++)
        {
            map.Lines.Add(GetLine(i));
        }
        return map;
    }
    /// <summary>
    /// Reads one node row. ExistsInDB is set and orgNodeId records the loaded id, which SetNode
    /// later passes alongside the new one.
    /// </summary>
    private cESMapNode GetNode(int mapId, int pos)
    {
        BOTable nodeTable = SubTable("ES_MapNode");
        cESMapNode mapNode = new cESMapNode();
        mapNode.ExistsInDB = true;

        mapNode.NodeId = nodeTable.GetFldValue<int>("nodeId", pos);
        mapNode.orgNodeId = mapNode.NodeId;
        mapNode.NodeName = nodeTable.GetFldValue<string>("nodeName", pos);
        mapNode.Op = (CESEnum_NodeOpType)(nodeTable.GetFldValue<int>("op", pos));
        mapNode.ObjId = nodeTable.GetFldValue<int>("objId", pos);
        mapNode.ObjName = nodeTable.GetFldValue<string>("objName", pos);
        mapNode.BannerObjId = nodeTable.GetFldValue<int>("bannerObjId", pos);
        mapNode.BannerObjName = nodeTable.GetFldValue<string>("BannerObjName", pos);
        mapNode.RunProg = nodeTable.GetFldValue<string>("runProg", pos);
        mapNode.ToUrl = nodeTable.GetFldValue<string>("toUrl", pos);
        mapNode.GraNodeKey = nodeTable.GetFldValue<string>("graNodeKey", pos);
        mapNode.PicPath = nodeTable.GetFldSource("pic", pos);
        mapNode.Params = nodeTable.GetFldValue<string>("Params", pos);
        if (!string.IsNullOrEmpty(mapNode.PicPath))
        {
            string currentDir;
            // The map id and node id are appended as text, with no separator. For example, map 12
            // and node 345 give MapNode_12345. Any older file of that name is deleted before the
            // move.
            currentDir = DBHelper.GetKKWkDir(m_oConnState) + Path.DirectorySeparatorChar + "MapNode_" + mapId + mapNode.NodeId;
            File.Delete(currentDir);
            File.Move(mapNode.PicPath, currentDir);
            mapNode.PicPath = currentDir;
        }
        return mapNode;
    }
    /// <summary>
    /// Reads one line row. orgMapId and orgLineKey record the loaded values. The endpoint keys come
    /// from the view's columns, not from anything SetLine wrote.
    /// </summary>
    private cESLine GetLine(int pos = 0)
    {
        cESLine mapLine = new cESLine();
        mapLine.ExistsInDB = true;
        BOTable lineTable = SubTable("ES_MapLine");

        mapLine.MapId = lineTable.GetFldValue<int>("mapId", pos);
        mapLine.orgMapId = mapLine.MapId;
        mapLine.LineKey = lineTable.GetFldValue<string>("LineKey", pos);
        mapLine.orgLineKey = mapLine.LineKey;
        mapLine.StartNodeId = lineTable.GetFldValue<int>("StartNodeId", pos);
        mapLine.EndNodeId = lineTable.GetFldValue<int>("EndNodeId", pos);
        mapLine.Style = lineTable.GetFldValue<int>("style", pos);
        mapLine.StartNodeKey = lineTable.GetFldValue<string>("StartNodeKey", pos);
        mapLine.EndNodeKey = lineTable.GetFldValue<string>("EndNodeKey", pos);

        return mapLine;
    }

    /// <summary>
    /// Inserts a new map with its nodes and lines in one transaction. It returns false on a failed
    /// insert or an exception, with the message kept by SetErr. EndTrans always runs in finally,
    /// including on an early return that skips the commit.
    /// </summary>
    public bool Add(ref cESMap map)
    {
        bool autoTrans = false; ;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref autoTrans);
            // Called with ref because SetRepo writes the new MapId and NodeIds back into the
            // caller's objects.
            SetRepo(ref map);
            if (!Add(true, "", true)) return false;

            return CommitTrans(ref autoTrans);
        }
        catch (Exception err)
        {
            SetErr("Error in cESMapRepo.Add:" + err.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally { EndTrans(autoTrans); }
    }
    /// <summary>
    /// Same flow as Add, but it calls the base Update. All node rows receive new ids from SetNode.
    /// </summary>
    public bool Update(ref cESMap map)
    {
        bool autoTrans = false; ;
        try
        {
            ClearValuesAndFilter();
            BeginTrans(ref autoTrans);
            SetRepo(ref map);
            if (!Update(true, "", false, "")) return false;
            return CommitTrans(ref autoTrans);
        }
        catch (Exception err)
        {
            SetErr("Error in cESMapRepo.Update:" + err.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally { EndTrans(autoTrans); }
    }
    /// <summary>
    /// Updates only the ACL, the object name and the map row's id, name and background columns. The
    /// spec, nodes and lines are not touched.
    /// </summary>
    public bool UpdateProp(cESMap map)
    {
        bool autoTrans = false;
        try
        {
            ClearValuesAndFilter();

            BeginTrans(ref autoTrans);
            if (!UpdAcl(ref map.BaseObj)) return false;
            // Writes just ObjName for the row keyed by ObjId.
            MainTable.Update2DB(-1, "ObjId", "ObjName");

            BOTable mapTable = SubTable("ES_FuncMap");

            mapTable.SetFldValue("mapId", map.MapId, map.OrgMapId, 0);
            mapTable.SetFldValue("mapName", map.MapName, 0, false);
            mapTable.SetFldValue("BGColor", map.BGColor, 0, false);
            mapTable.SetFldValue("BGImg", map.BGImg, 0, false);
            if (!string.IsNullOrEmpty(map.BGImg))
            {
                mapTable.SetFldBlob("BGImg", map.BGImg, 0);
            }
            mapTable.SetFldValue("BGImgLayout", (int)map.BGImgLayout, 0, false);
            // Writes only the listed columns of the map row keyed by mapId.
            mapTable.Update2DB(-1, "mapId", "mapName,BGColor,BGImg,BGImgLayout");
            return CommitTrans(ref autoTrans);

        }
        catch (Exception err)
        {
            SetErr(" Error in cESMap.UpdateProp:" + err.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally { EndTrans(autoTrans); }
    }

    /// <summary>
    /// Returns false for id 0 before any transaction starts. Otherwise the delete is filtered by
    /// ObjId, and the cascade links from Init_ cover the map, node and line rows.
    /// </summary>
    public bool Delete(int mapId)
    {
        bool autoTrans = false;
        try
        {
            ClearValuesAndFilter();
            if (mapId == 0) return false;

            BeginTrans(ref autoTrans);

            MainTable.SetFilter("ObjId", mapId);
            if (!Delete(true, true, true)) return false;
            return CommitTrans(ref autoTrans);
        }
        catch (Exception err)
        {
            SetErr("Error in cESMapRepo.Delete:" + err.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally { EndTrans(autoTrans); }
    }

    /// <summary>
    /// Two-step lookup. It first queries the map sub-table, either for the row with builtIn = 1, in
    /// which case id is ignored, or for mapId = id. Then it reloads the whole object by the mapId
    /// it found and rebuilds it with GetRepoInfo. It returns null on a failed query, a zero id or a
    /// failed load.
    /// </summary>
    public cESMap GetOne(int id, bool builtIn = false)
    {
        ClearValuesAndFilter();

        BOTable mapTable = SubTable("ES_FuncMap");
        if (builtIn)
        {
            mapTable.SetFilter("builtIn", 1);

        }
        else
        {
            mapTable.SetFilter("mapId", id);

        }
        if (!mapTable.GetOne("", false))
        {
            SetErr(mapTable.ErrInfo);
            return null;
        }
        int oId = mapTable.GetFldValue<int>("mapId", 0, false);
        if (oId == 0) return null;

        // Clears the first query's filter and values so the second load is filtered by ObjId
        // alone.
        ClearValuesAndFilter();
        MainTable.SetFilter("ObjId", oId);
        if (!GetOne(false, "", "", true, false)) return null;
        return GetRepoInfo();
    }

    /// <summary>
    /// Copies desc into spec and expands it there, returning false with the error recorded if
    /// anything throws.
    /// </summary>
    public bool MakeParam(string desc, ref string spec)
    {
        try
        {
            spec = desc;

            ClearErr();

            // The current user's values are loaded under names. GetSysVar then gives two
            // comma-separated lists of equal order: comments holds those names, and symbols holds
            // the placeholder text that stands in the spec as <symbol>.
            Dictionary<string, object> sysVars = new Dictionary<string, object>();
            RulePubFunc.f_getUserInfo(ref sysVars, m_oDba, st.loginInfo.userId, true, st.loginInfo.sesId);
            string symbols = "";
            string comments = "";
            cExpressionWrapper oE = new cExpressionWrapper();
            oE.GetSysVar(ref symbols, ref comments, false);

            string[] sysVarsEq = comments.Split(',');
            string[] sysVarsNEq = symbols.Split(',');
            for (int j = 0; j < sysVarsEq.Length; j++)
            {
                if (sysVars.ContainsKey(sysVarsEq[j]))
                {
                    // Pairs the lists by index. With symbols "a,b" and comments "X,Y", "<b>" is
                    // replaced by the value stored under "Y".
                    spec = spec.Replace("<" + sysVarsNEq[j] + ">", sysVars[sysVarsEq[j]].ToString());
                }
            }

            string keyFunc = "";
            // Evaluates the rightmost MD5( or BASE64( call first, so nested calls resolve inside
            // out. For "MD5(BASE64(abc))" the first match is BASE64( at 4; the next ")" is at 14,
            // so the value is the substring from 11 of length 3, "abc". Then MD5( is applied to
            // the result.
            int nPos = IndexOfLastKeyChar(spec, ref keyFunc);
            while (nPos > -1)
            {
                // If no ")" follows, IndexOf gives -1 and Substring throws, so MakeParam returns
                // false.
                int nPos1 = spec.IndexOf(")", nPos);
                string val = spec.Substring(nPos + keyFunc.Length, nPos1 - nPos - keyFunc.Length);
                // Replace swaps every identical call text in the spec, not only the one found.
                spec = spec.Replace(string.Format(keyFunc + "{0})", val), ExecMethod(keyFunc, val));
                nPos = IndexOfLastKeyChar(spec, ref keyFunc);
            }
        }
        catch (Exception err)
        {
            SetErr(err);
            return false;
        }
        return true;
    }
    /// <summary>
    /// Returns the largest LastIndexOf over the two keywords, or -1 when neither occurs, and sets
    /// outChar to the keyword found there.
    /// </summary>
    private int IndexOfLastKeyChar(string src, ref string outChar)
    {
        string[] keywords = { "MD5(", "BASE64(" };

        int nPos = -1;

        for (int i = 0; i < keywords.Length; i++)
        {
            int nPosTmp = src.LastIndexOf(keywords[i]);
            if (nPosTmp > nPos)
            {
                nPos = nPosTmp;
                outChar = keywords[i];
            }
        }
        return nPos;

    }

    /// <summary>
    /// An unknown keyword returns the value unchanged. BASE64 encodes the value's UTF-8 bytes.
    /// </summary>
    private string ExecMethod(string keyFunc, string value)
    {
        if (keyFunc == "MD5(")
        {
            return Pubfunc.MD5_Str1(value);
        }
        else if (keyFunc == "BASE64(")
        {
            return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(value));
        }
        return value;
    }

    #endregion
}
