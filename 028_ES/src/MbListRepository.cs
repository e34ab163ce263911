/*
 * Stores list layouts as ES_MbList rows together with their items, and keeps item text in step
 * with table and field renames. GetOne reads a list, loads its items through MbListItemRepository
 * and derives the largest item Y and H. SaveFormList and SaveDetailList write the list row and
 * then each item. SaveFormList also sets the list on a function record and, when that function's
 * LinkType is 0, records the table and field ids the items depend on. FromXml rebuilds and saves a
 * list from an XML element, and UpdateByTabFldNameChanged rewrites item text from old:new name
 * pairs.
 */
#region Using

using System.Collections.Generic;
using System.Xml;
using CLDBCommon;
using System;
using System.Text.RegularExpressions;
#endregion

public class MbListRepository : BOSet
{
	/// <summary>
	/// Only the connecting constructor assigns this field; with the parameterless constructor it
	/// stays null. GetOne, both saves and both deletes call it, so they need that constructor.
	/// </summary>
	private MbListItemRepository _listItemRepo;
    /// <summary>
    /// _funcInfoRepo and _dataRefEditor are created eagerly but are connected only in the
    /// connecting constructor.
    /// </summary>
    private MbFuncInfoRepository _funcInfoRepo = new MbFuncInfoRepository();
    private ESDataRef _dataRefEditor = new ESDataRef();

	public MbListRepository() 
	{
		Init_();
	}

	public MbListRepository( CESTypeConnState dConn)
		: this()
	{

		Connect(dConn);

        _funcInfoRepo.Connect(dConn);
		_listItemRepo = new MbListItemRepository(dConn);
        // The data-reference editor is connected with this repository's m_oDba rather than with
        // dConn, which the other helpers get.
        _dataRefEditor.Connect(base.m_oDba);
	}

	protected override void Init_()
	{
		// ListId is the only field tied to a SysId (SysIdMbListId). SaveFormList and
		// SaveDetailList read it back from record 0 after Add2DB to learn the new id.
		MainTable.SetTableName("ES_MbList");

		MainTable.AddField("ListId", ESDataTypes.Int, sysIdName: CESEnum_SysId.SysIdMbListId, isPk: true);
		MainTable.AddField("ApplyTo", ESDataTypes.Int, sysIdName: CESEnum_SysId.none);
		MainTable.AddField("ListItemMaxHeight", ESDataTypes.Int, sysIdName: CESEnum_SysId.none);
		MainTable.AddField("ShowType", ESDataTypes.Int, sysIdName:  CESEnum_SysId.none);
        MainTable.AddField("State", ESDataTypes.Int, sysIdName: CESEnum_SysId.none);
        MainTable.AddField("UpdTime", ESDataTypes.DateTime, sysIdName: CESEnum_SysId.none, isIdentity: false);
    }

	/// <summary>
	/// Copies record nPos into a new MbList, reading ApplyTo directly as Enum_ListApplyTo. GetOne
	/// fills Items, MaxH and MaxY afterwards.
	/// </summary>
	private MbList GetCurDBOne( int nPos = 0)
	{
        MbList x = new MbList();

        x.ListId = MainTable.GetFldValue<int>("ListId", nPos);
        x.ApplyTo = MainTable.GetFldValue<Enum_ListApplyTo>("ApplyTo", nPos);
        x.ListItemMaxHeight = MainTable.GetFldValue<int>("ListItemMaxHeight", nPos);
        x.State = MainTable.GetFldValue<int>("State", nPos);
        x.ShowType = MainTable.GetFldValue<int>("ShowType", nPos);

        return x;
	}

    /// <summary>
    /// ClearErr runs first, so a null return for listId 0 (where the database is not touched)
    /// leaves no error set. A null return after a failed read carries MainTable's error. LinkType
    /// is passed on to the item read.
    /// </summary>
    public MbList GetOne(int listId, int LinkType=0)
    {
        ClearErr();
        if (listId == 0)
        {
            return null;
        }

        MbList x = new MbList();

        ClearValuesAndFilter();
        MainTable.SetFilter("ListId", listId);
        if (!MainTable.GetOne())
        {
            this.SetErr(MainTable.ErrInfo);
            return null;
        }

        x = GetCurDBOne();

        // If the item read returns null, x.Items is null and _getMaxYMaxH leaves both maxima at 0.
        List<MbListItem> items = _listItemRepo.GetAll(x.ListId, LinkType);
        x.Items = items;

        int maxY = 0;
        int maxH= 0;
        _getMaxYMaxH(items, ref maxY, ref maxH);

        x.MaxH = maxH;
        x.MaxY = maxY;

        return x;
    }

    /// <summary>
    /// Scans for the largest Y and the largest H separately, so the two can come from different
    /// items. For example, items with (Y 10, H 40) and (Y 30, H 20) give maxY 30 and maxH 40. Both
    /// start at 0, so null, empty or all-negative input yields 0.
    /// </summary>
    private void _getMaxYMaxH(List<MbListItem> items , ref int maxY, ref int maxH)
    {
        maxY = 0;
        maxH = 0;
        if (items == null)
        {
            return;
        }

        foreach (MbListItem item in items)
        {
            if (item.Y > maxY)
            {
                maxY = item.Y;
            }

            if (item.H > maxH)
            {
                maxH = item.H;
            }
        }
    }

    /// <summary>
    /// Writes every list column except UpdTime into record nPos; Add2DB or Update2DB then acts on
    /// these values.
    /// </summary>
    private void SetFldValues(MbList x, int nPos = 0)
    {
        MainTable.SetFldValue("ListId", x.ListId, x.ListId,nPos );
        MainTable.SetFldValue("ApplyTo", x.ApplyTo,nPos );
        MainTable.SetFldValue("ListItemMaxHeight", x.ListItemMaxHeight,nPos );
        MainTable.SetFldValue("State", x.State,nPos );
        MainTable.SetFldValue("ShowType", x.ShowType,nPos );
    }

    /// <summary>
    /// A ListId of 0 means a new list: the row is inserted and the new id is written back into x,
    /// so the function record and the items below use it. Any other ListId updates the existing row
    /// in place.
    /// </summary>
    public bool SaveFormList(MbList x, int funcId)
    {
        bool bLocalDbTrans = false;
        try
        {
            BeginTrans(ref bLocalDbTrans);

            ClearValuesAndFilter();
            SetFldValues(x, 0);

            if (x.ListId == 0)
            {
                // Add
                if (!MainTable.Add2DB())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }

                x.ListId = MainTable.GetFldValue<int>("ListId", 0);
            }
            else
            {
                if (!MainTable.Update2DB())
                {
                    SetErr(MainTable.ErrInfo);
                    return false;
                }
            }

            // If GetOne returns null here, the next line throws; the catch then records the
            // message and the method returns false.
            MbFuncInfo func = _funcInfoRepo.GetOne(funcId, false);
            func.FormList = x.ListId;
            _funcInfoRepo.Save(ref func, false, false);

            foreach (MbListItem item in x.Items)
            {
                // Each item gets the list's id before its save, which matters for a new list whose
                // id was assigned just above.
                item.ListId = x.ListId;
                _listItemRepo.Save(item);
            }

            // Dependencies are recorded only for a function with LinkType 0, and only when at
            // least one table or field id was collected. func.LinkId is the root used to resolve
            // those ids.
            if (func.LinkType == 0)
            {
                ESType_RuleRelation rr = _formAnalyseDataInfo(x);
                if (!string.IsNullOrEmpty(rr.RelaRtts) || !string.IsNullOrEmpty(rr.RelaRtfs))
                {
                    _convertRttFld2BasedOnDbTableFld(rr, func.LinkId);

                    // A false return from SetDataRef copies the editor's error and returns false
                    // before CommitTrans is reached.
                    if(!_dataRefEditor.SetDataRef(
                            Enum_DataRef_RefType.eRefInMbList,
                            x.ListId.ToString(),
                            rr.RelaRtts,
                            rr.RelaRtfs,
                            rr.RelaDataTables,
                            rr.RelaDataFields,"") )
                    {
                        SetErr(_dataRefEditor.ErrInfo);
                        return false;
                    }
                }
            } 

            return CommitTrans(ref bLocalDbTrans);
        }
        catch (Exception error)
        {
            SetErr(string.Format("Error in MbListRepository.SaveFormList: {0}", error.Message),
                errType: CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bLocalDbTrans);
        }
    }
    
    /// <summary>
    /// For each comma-separated id in RelaRtts, it adds the DtId of the matching table under rootId
    /// to RelaDataTables. For each id in RelaRtfs, it adds the found field's BaseFldId to
    /// RelaDataFields. A non-numeric entry makes int.Parse throw, which ends in SaveFormList's
    /// catch.
    /// </summary>
    private void _convertRttFld2BasedOnDbTableFld(ESType_RuleRelation rr, string rootId)
    {
        ESRtTableRepo rtTabRepo = new ESRtTableRepo();
        rtTabRepo.Connect(st);
        ESRtTables rtts= rtTabRepo.GetRtTablesOnRt(rootId);

        if (!string.IsNullOrEmpty(rr.RelaRtts))
        {
            foreach (string strRttId in rr.RelaRtts.Split(','))
            {
                int tableId = rtts.ItemById(int.Parse(strRttId)).DtId;
                Pubfunc.f_appItemToList(tableId.ToString(), ref rr.RelaDataTables);
            }
        }

        if (!string.IsNullOrEmpty(rr.RelaRtfs))
        {
           foreach( string strRtfId in rr.RelaRtfs.Split(','))
            {
                Pubfunc.f_appItemToList( rtts.FindFld( int.Parse(strRtfId)).BaseFldId.ToString(), ref rr.RelaDataFields);
            }
        }
    }
    
    /// <summary>
    /// Collects the ids each item depends on. BindTableFld items give their own TabId and FldId,
    /// and Custom items give every {tab.fld} pair in CustomContentInnerSpec; items in other modes
    /// add nothing. For example, the spec {12.7}*{12.9} passes 12 to RelaRtts twice, and 7 and 9 to
    /// RelaRtfs.
    /// </summary>
    private ESType_RuleRelation _formAnalyseDataInfo(MbList frm )
    {
        ESType_RuleRelation rr = new ESType_RuleRelation();
        
        foreach (MbListItem it in frm.Items)
        {
            if (it.Mode == Enum_MbListItemMode.BindTableFld)
            {
                string strRttId = it.TabId.ToString();
                Pubfunc.f_appItemToList(strRttId, ref rr.RelaRtts);
                Pubfunc.f_appItemToList(it.FldId.ToString(), ref rr.RelaRtfs);
            }
            else if (it.Mode == Enum_MbListItemMode.Custom)
            {
                // The pattern matches digits only, so table or field names left unconverted by
                // _CustomContentInnerSpec are not counted. A null spec would make Regex.Matches
                // throw.
                MatchCollection matchs = Regex.Matches(it.CustomContentInnerSpec, @"\{(?<tab>\d+)\.(?<fld>\d+)\}");
                foreach (Match ma in matchs)
                {
                    Pubfunc.f_appItemToList(ma.Result("${tab}"), ref rr.RelaRtts);
                    Pubfunc.f_appItemToList(ma.Result("${fld}"), ref rr.RelaRtfs);
                }
            }
        }

        return rr;
    }
    
    /// <summary>
    /// tblRelaShipStr is one old:new table pair, and fldRelaShipStr is a comma-separated list of
    /// tbl.old:new field pairs. With isInnerType false, the whole text must be a single tbl.fld
    /// reference. With true, every braced {tbl.fld} in the text is checked. Table renames run
    /// first, so a field pair must name the table by its new name to match a reference that was
    /// just renamed.
    /// </summary>
    private string _replaceRtTblRtFldName(string text, string tblRelaShipStr, string fldRelaShipStr, bool isInnerType = false)
    {
        Match m, m1, m2;
        MatchCollection matches;

        if (!string.IsNullOrEmpty(tblRelaShipStr))
        {
            // The lazy old group stops at the first colon, so A:B:C gives old A and new B:C.
            m = Regex.Match(tblRelaShipStr, @"^(?<old>.*?):(?<new>.*?)$");
            if (m.Success)
            {
                if (!isInnerType)
                {
                    // For example, the text Orders.Qty with the pair Orders:Sales becomes
                    // Sales.Qty; text whose table part differs is left as it is.
                    m1 = Regex.Match(text, @"^(?<tbl>.*?)\.(?<fld>.*?)$");
                    if (m1.Success && m1.Result("${tbl}") == m.Result("${old}"))
                    {
                        text = m.Result("${new}") + "." + m1.Result("${fld}");
                    }
                }
                else
                {
                    matches = Regex.Matches(text, @"\{(?<tbl>.*?)\.(?<fld>.*?)\}");
                    foreach (Match ma in matches)
                    {
                        if (ma.Result("${tbl}") == m.Result("${old}"))
                        {
                            // Replace changes every copy of the matched token at once, so a later
                            // match of the same token finds nothing left to replace.
                            text = text.Replace(ma.Value, "{" + m.Result("${new}") + "." + ma.Result("${fld}") + "}");
                        }
                    }
                }
            }
        }

        if (!string.IsNullOrEmpty(fldRelaShipStr))
        {
            foreach (string fldS in fldRelaShipStr.Split(','))
            {
                // For example, T.a:b renames field a of table T to b. An entry without a dot or a
                // colon fails the match and is skipped.
                m2 = Regex.Match(fldS, @"^(?<tbl>.*?)\.(?<old>.*?):(?<new>.*?)$");
                if (m2.Success)
                {
                    if (!isInnerType )
                    {
                        m1 = Regex.Match(text, @"^(?<tbl>.*?)\.(?<fld>.*?)$");
                        if (m1.Success && m1.Result("${tbl}") == m2.Result("${tbl}") && m1.Result("${fld}") == m2.Result("${old}"))
                        {
                            // In the plain form the whole text is rebuilt from the pair, so T.a
                            // becomes T.b.
                            text = m2.Result("${tbl}") + "." + m2.Result("${new}");
                        }
                    }
                    else
                    {
                        //  在自定义模式下列表计算项组件的计算式采用带大括号的表名.字段名的格式
                        matches = Regex.Matches(text, @"\{(?<tbl>.*?)\.(?<fld>.*?)\}");
                        foreach (Match ma in matches)
                        {
                            if (ma.Result("${tbl}") == m2.Result("${tbl}") && ma.Result("${fld}") == m2.Result("${old}"))
                            {
                                text = text.Replace(ma.Value, "{" + m2.Result("${tbl}") + "." + m2.Result("${new}") + "}");
                            }
                        }
                    }
                }
            }
        }

        return text;
    }
    
    /// <summary>
    /// Grid items are skipped. For BindTableFld items only PreviewContent is rewritten, as a single
    /// reference. For Custom items, PreviewContent and CustomContent are rewritten in the braced
    /// form. An item is written back through ItemSaveOnlyListItem only when some text changed.
    /// </summary>
    internal void UpdateByTabFldNameChanged(MbList func, string tblRelaShipStr, string fldRelaShipStr)
    {
        string newStr,newStr2,oldStr;

        foreach (MbListItem item in func.Items)
        {
            if (item.ShowType != Enum_ListItemType.Grid)
            {
                if (item.Mode == Enum_MbListItemMode.BindTableFld)
                {
                    oldStr = item.PreviewContent;
                    item.PreviewContent = _replaceRtTblRtFldName(item.PreviewContent, 
                        tblRelaShipStr,fldRelaShipStr,false);

                    if( oldStr != item.PreviewContent)
                    {
                        _listItemRepo.ItemSaveOnlyListItem(item);
                    }
                }
                else if (item.Mode == Enum_MbListItemMode.Custom)
                {
                    oldStr= item.PreviewContent;
                    newStr = _replaceRtTblRtFldName(item.PreviewContent, tblRelaShipStr, fldRelaShipStr,true);

                    newStr2 = _replaceRtTblRtFldName(item.CustomContent, tblRelaShipStr, fldRelaShipStr,true);
                    
                    if (oldStr != newStr || item.CustomContent!=newStr2 )
                    {
                        item.PreviewContent = newStr;
                        item.CustomContent = newStr2;
                        _listItemRepo.ItemSaveOnlyListItem(item);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Entries that fail TryParse are skipped, and so are ids for which GetOne returns null. For
    /// example, 5,x,0 loads only list 5: x does not parse, and 0 makes GetOne return null.
    /// </summary>
    internal void UpdateByTabFldNameChanged(string formLists, string tblRelaShipStr, string fldRelaShipStr)
    {
        int nn = 0;
        foreach( string s in formLists.Split(','))
        {
            if( int.TryParse(s, out nn))
            {
                MbList formList = GetOne(nn, 0);
                if (formList != null)
                {
                    UpdateByTabFldNameChanged(formList, tblRelaShipStr, fldRelaShipStr);
                }
            }
        }
    }

    /// <summary>
    /// Always inserts, whatever x.ListId holds. It then reads the new id from record 0 into the
    /// caller's x and puts it on every item before saving that item.
    /// </summary>
    public bool SaveDetailList(ref MbList x)
    {
        bool bLocalDbTrans = false;
        try
        {
            BeginTrans(ref bLocalDbTrans);

            ClearValuesAndFilter();
            SetFldValues(x, 0);

            if( !MainTable.Add2DB())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            x.ListId = MainTable.GetFldValue<int>("ListId", 0);
            
            foreach (MbListItem item in x.Items)
            {
                item.ListId = x.ListId;
                _listItemRepo.Save(item);
            }

            return CommitTrans(ref bLocalDbTrans);
        }
        catch (Exception error)
        {
            SetErr(string.Format("Error in MbListRepository.SaveDetailList: {0}", error.Message),
                errType: CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bLocalDbTrans);
        }
    }
    
    /// <summary>
    /// Deletes the list row, then the items in x.Items through DeleteListLayoutItems. The first
    /// item that fails returns false before CommitTrans. A null Items makes the foreach throw, and
    /// the catch turns that into false.
    /// </summary>
    public bool Delete(MbList x)
    {
        bool bLocalDbTrans = false;
        try
        {
            BeginTrans(ref bLocalDbTrans);

            ClearValuesAndFilter();

            MainTable.SetFilter("ListId", x.ListId);

            if (!MainTable.Delete())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            if (!DeleteListLayoutItems(x.Items))
            {
                return false;
            }

            return CommitTrans(ref bLocalDbTrans);
        }
        catch (Exception error)
        {
            SetErr(string.Format("Error in MbListRepository.Delete: {0}", error.Message),
                errType: CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            EndTrans(bLocalDbTrans);
        }
    }

    /// <summary>
    /// Stops at the first failing delete and copies that repository's error; an empty list returns
    /// true.
    /// </summary>
    public bool DeleteListLayoutItems(List<MbListItem> items)
    {
        foreach (MbListItem item in items)
        {
            if (!_listItemRepo.Delete(item))
            {
                this.SetErr(_listItemRepo.ErrInfo);
                return false;
            }
        }
        return true;
    }

    /// <summary>
    /// 删除列表时也一并删除其子对象
    /// </summary>
    public bool Delete(int ListId)
    {
        // Unlike Delete(MbList), this overload reads the items from the database after the list
        // row is deleted instead of taking them from the caller. A null result from GetAll is
        // treated as no items.
        bool bLocalDbTrans = false;
        try
        {
            BeginTrans(ref bLocalDbTrans);

            ClearValuesAndFilter();
            MainTable.SetFilter("ListId", ListId);
            if (!MainTable.Delete())
            {
                SetErr(MainTable.ErrInfo);
                return false;
            }

            //  删除子表
            _listItemRepo.JoinTrans(this.dba);
            List<MbListItem> items = _listItemRepo.GetAll(ListId);
            if (items != null)
            {
                foreach (MbListItem item in items)
                {
                    if (!_listItemRepo.Delete(item))
                    {
                        this.SetErr(_listItemRepo.ErrInfo);
                        return false;
                    }
                }
            }

            return CommitTrans( ref bLocalDbTrans );
        }
        catch (Exception error)
        {
            SetErr(string.Format("Error in MbListRepository.Delete: {0}", error.Message),
                errType:CESEnum_ErrType.Customed );
            return false;
        }
        finally
        {
            EndTrans( bLocalDbTrans);
        }
    }
    
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    /// <summary>
    /// A null node counts as success and leaves listId unchanged. ApplyTo, ListItemMaxHeight,
    /// ShowType and State are required integers: a missing attribute gives an empty string, so
    /// int.Parse throws, and nothing here catches it.
    /// </summary>
    public bool FromXml( XmlElement node , ESRtTables rtts , ref int listId)
    {
        if( node == null)
        {
            return true;
        }

        MbList frmList = new MbList();

        // save form list info
        frmList.ListId = 0;
        frmList.ApplyTo = (Enum_ListApplyTo)int.Parse(node.GetAttribute("ApplyTo"));
        frmList.ListItemMaxHeight = int.Parse(node.GetAttribute("ListItemMaxHeight"));
        frmList.ShowType = int.Parse(node.GetAttribute("ShowType"));
        frmList.State = int.Parse(node.GetAttribute("State"));

        //  save form list items only
        int tabId, fldId;
        string fullName,img;
        MbListItem item;
        MbListItemGrid grid;
        XmlElement listItems = (XmlElement)node.SelectSingleNode("MbListItems");
        if (listItems != null)
        {
            foreach (XmlElement el in listItems.ChildNodes)
            {
                if (el.Name != "MbListItem")
                    continue;

                item = new MbListItem();
                // The item joins Items before its FullName is resolved. An item whose table or
                // field is not found stays in the list with only its default values.
                frmList.Items.Add(item);

                fullName = el.GetAttribute("FullName");
                fldId = 0;
                tabId = 0;
                if (!string.IsNullOrEmpty(fullName))
                {
                    // FullName is split at its dots into table and field names, so T.f looks up
                    // field f of table T. A name with no dot makes index [1] throw. The remaining
                    // attributes are read only when both ids come back non-zero.
                    rtts.FindRtfsByFullName(fullName.Split('.')[0], fullName.Split('.')[1], ref tabId, ref fldId);
                }
                if (  !(fldId == 0 || tabId == 0))
                {
                    item.ListItemId = 0;
                    item.ListId = 0;
                    item.FldIndex = int.Parse(el.GetAttribute("FldIndex"));
                    item.Mode = (Enum_MbListItemMode)int.Parse(el.GetAttribute("Mode"));
                    item.TabId = tabId;
                    item.FldId = fldId;
                    item.SysVar = el.GetAttribute("SysVar");
                    item.ConstContent = el.GetAttribute("ConstContent");
                    item.PreviewContent = el.GetAttribute("PreviewContent");
                    item.CustomContent = el.GetAttribute("CustomContent");
                    // Table and field names in CustomContent are converted to ids against rtts
                    // here, at import time.
                    item.CustomContentInnerSpec = _CustomContentInnerSpec(item.CustomContent, rtts);
                    item.X = int.Parse(el.GetAttribute("X"));
                    item.Y = int.Parse(el.GetAttribute("Y"));
                    item.W = int.Parse(el.GetAttribute("W"));
                    item.H = int.Parse(el.GetAttribute("H"));
                    item.Color = el.GetAttribute("Color");
                    item.FontSize = int.Parse(el.GetAttribute("FontSize"));
                    item.ShowType = (Enum_ListItemType)int.Parse(el.GetAttribute("ItemType"));
                    item.ShowTitle = int.Parse(el.GetAttribute("ShowTitle")) == 1;
                    item.Title = el.GetAttribute("Title");

                    if (el.HasAttribute("GridTitleBold"))
                    {
                        item.GridTitleBold = int.Parse(el.GetAttribute("GridTitleBold")) == 1;
                    }
                    if (el.HasAttribute("GridTitleColor"))
                    {
                        item.GridTitleColor = el.GetAttribute("GridTitleColor");
                    }
                    if (el.HasAttribute("GridTitleBgColor"))
                    {
                        item.GridTitleBgColor = el.GetAttribute("GridTitleBgColor");
                    }
                    if (el.HasAttribute("GridContentColor"))
                    {
                        item.GridContentColor = el.GetAttribute("GridContentColor");
                    }
                    if (el.HasAttribute("GridContentBgColor"))
                    {
                        item.GridContentBgColor = el.GetAttribute("GridContentBgColor");
                    }
                    if (el.HasAttribute("AutoHeight"))
                    {
                        item.AutoHeight = int.Parse(el.GetAttribute("AutoHeight")) == 1;
                    }
                    if (el.HasAttribute("GridColsW"))
                    {
                        item.GridColsW = el.GetAttribute("GridColsW");
                    }

                    // The attribute holds base64 data. It is written to a file under the login
                    // work directory's extmp folder, with a name built from
                    // Pubfunc.RandomNumber(6), and item.Img then holds that file path.
                    img = el.GetAttribute("Img");
                    if (!string.IsNullOrEmpty(img))
                    {
                        item.Img = string.Format(@"{0}\extmp\ListItemSaveImg{1}.jpg",
                            st.loginInfo.workDir, Pubfunc.RandomNumber(6));
                        Pubfunc.Base642File(img, item.Img);
                    }

                    XmlElement gridsEl = (XmlElement)el.SelectSingleNode("MbListItemGrids");
                    if (gridsEl != null)
                    {
                        foreach (XmlElement el2 in gridsEl.ChildNodes)
                        {
                            if (el2.Name != "MbListItemGrid")
                                continue;


                            grid = new MbListItemGrid();
                            // As with items, the grid column is added before its FullName is
                            // resolved, so an unresolved one keeps its defaults.
                            item.GridCols.Add(grid);

                            fullName = el2.GetAttribute("FullName");
                            fldId= 0;
                            tabId = 0;
                            if (!string.IsNullOrEmpty(fullName))
                            {
                                rtts.FindRtfsByFullName(fullName.Split('.')[0], fullName.Split('.')[1], ref tabId, ref fldId);
                            }
                            if ( !(fldId== 0 || tabId == 0))
                            {
                                grid.ListItemId = 0;
                                grid.FldIndex = int.Parse(el2.GetAttribute("FldIndex"));
                                grid.TabId = tabId;
                                grid.FldId = fldId;
                            }
                        }
                    }
                }
            }
        }

        // No database row is written before this call, so an exception while parsing leaves no
        // partial list in the database.
        bool r = SaveDetailList(ref frmList);
        listId = frmList.ListId;

        return r;
    }
    
    //  把自定义计算式中的系统变量转换为表名和字段id表示法
    private string _CustomContentInnerSpec(string content , ESRtTables rtts)
    {
        // Null or empty content returns an empty string.
        if (string.IsNullOrEmpty(content))
        {
            return "";
        }

        string tblName, fullName, newName;
        int tblId;

        //  把表名.字段名替换为表id.字段id的形式。自定义模式计算必须采用id形式。
        //  这样客户端计算时才能判断依赖哪个表，从而FullDeps回传给服务端
        foreach (ESRtTable tbl in rtts)
        {
            // Each braced {RealName.FieldName} is replaced with {TableId.FieldId}; for example,
            // {T.f} with table id 3 and field id 8 becomes {3.8}. Tokens with no match in rtts
            // stay as names. If a name occurs in two tables, the first table visited wins, because
            // its replacement removes the token.
            tblName = tbl.RealName;
            tblId = tbl.Id;

            foreach (ESRtField fld in tbl.Fields)
            {
                fullName =  "{" + tblName + "." + fld.Name + "}";
                newName = "{" + tblId + "." + fld.Id + "}";

                content = content.Replace( fullName , newName);
            }
        }

        //  把系统变量从中文名改为sysVar.xxx的形式
        string s1 = "系统变量.表单摘要;系统变量.填报日期;系统变量.填报时间";
        // s1 and s2 are parallel semicolon lists: the n-th name in s1 is replaced by the n-th
        // sysVar name in s2. Both must keep the same number of entries, or indexing items2 goes
        // out of range.
        string s2 = "sysVar.SysRcDesc;sysVar.SysFillDay;sysVar.SysFillTime";
        string[] items1 = s1.Split(';');
        string[] items2 = s2.Split(';');
        for(int n=0; n<items1.Length ;n++)
        {
            content = content.Replace(items1[n], items2[n]);
        }

        return content;
    }

}
