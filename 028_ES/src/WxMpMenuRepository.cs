/*
 * Maps WxMpMenu objects to rows of ES_WxMenu through the BOSet base. Every public call first
 * clears the values and filters held on MainTable, then applies its own filter or values. Rows are
 * copied into objects by GetOne_ and copied back by SetValues_. Writes run inside a transaction
 * that EndTrans closes on every exit path. Failures are reported as a false or null return, with
 * exception text stored through SetErr.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

public class WxMpMenuRepository : BOSet
{
    #region 构造与初始化
    public WxMpMenuRepository()
        : base()
    {
        // Registers the table and its columns before any Connect, because every other method
        // relies on MainTable being set up.
        Init_();
    }

    public WxMpMenuRepository(CESTypeConnState b)
        : this()
    {
        this.Connect(b);
    }

    public void Connect(CESTypeConnState st)
    {
        // Connects with an empty second argument, unlike WxMpRepository, which passes "ESSystem".
        this.Connect(st, "");
    }



    protected override void Init_()
    {
        MainTable.SetTableName("ES_WxMenu");
        #region 字段
        // Id is the only column added with true and a system id. UpdTime below is declared but is
        // never read or written by the mapping methods.
        MainTable.AddField("Id", ESDataTypes.INT, "", "", 0, true, CESEnum_SysId.SysIdWxMenu);

        MainTable.AddField("WxMpId", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("Name", ESDataTypes.CHAR, "", "", 50, false);

        MainTable.AddField("SuperId", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("MenuType", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("LinkObjId", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("LinkObjName", ESDataTypes.CHAR, "", "", 20, false);

        MainTable.AddField("LinkUrl", ESDataTypes.CHAR, "", "", 100, false);

        MainTable.AddField("OrderNo", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("Level", ESDataTypes.INT, "", "", 0, false);

        MainTable.AddField("UpdTime", ESDataTypes.DATETIME, "", "", 0, false);

        #endregion
    }
    #endregion

    #region ORM

    /// <summary>
    /// Reads row dsIdx of the last query result. It copies Id into Id_ so that a later Save sends
    /// the loaded key alongside the current one.
    /// </summary>
    WxMpMenu GetOne_(int dsIdx = 0)
    {
        WxMpMenu x = new WxMpMenu();

        x.Id = MainTable.GetFldValue<int>("Id", dsIdx);

        x.WxMpId = MainTable.GetFldValue<int>("WxMpId", dsIdx);

        x.Name = MainTable.GetFldValue<string>("Name", dsIdx);

        x.SuperId = MainTable.GetFldValue<int>("SuperId", dsIdx);

        x.MenuType = (CESEnum_MpMenuType)MainTable.GetFldValue<int>("MenuType", dsIdx);

        x.LinkObjId = MainTable.GetFldValue<int>("LinkObjId", dsIdx);

        x.LinkObjName = MainTable.GetFldValue<string>("LinkObjName", dsIdx);

        x.LinkUrl = MainTable.GetFldValue<string>("LinkUrl", dsIdx);

        x.OrderNo = MainTable.GetFldValue<int>("OrderNo", dsIdx);

        x.Level = MainTable.GetFldValue<int>("Level", dsIdx);

        x.Id_ = x.Id;

        return x;

    }


    void SetValues_(WxMpMenu x, int valueIndex = 0)
    {
        #region 赋值语句

        // This four-argument overload takes both the current Id and the loaded Id_. The other
        // columns use the valueIndex-plus-false form.
        MainTable.SetFldValue("Id", x.Id, x.Id_, valueIndex);

        MainTable.SetFldValue("WxMpId", x.WxMpId, valueIndex, false);

        MainTable.SetFldValue("Name", x.Name, valueIndex, false);

        MainTable.SetFldValue("SuperId", x.SuperId, valueIndex, false);

        MainTable.SetFldValue("MenuType", (int)x.MenuType, valueIndex, false);

        MainTable.SetFldValue("LinkObjId", x.LinkObjId, valueIndex, false);

        MainTable.SetFldValue("LinkObjName", x.LinkObjName, valueIndex, false);

        MainTable.SetFldValue("LinkUrl", x.LinkUrl, valueIndex, false);

        MainTable.SetFldValue("OrderNo", x.OrderNo, valueIndex, false);

        MainTable.SetFldValue("Level", x.Level, valueIndex, false);


        #endregion
    }
    public List<WxMpMenu> GetAll(int mpId)
    {
        var xs = new List<WxMpMenu>();
        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("WxMpId", mpId, "=");

        // A failed query and a query with no rows look the same to the caller, because both return
        // an empty list.
        if (!this.GetList(true, false))
        {
            return xs;
        }

        for (int i = 0; i < this.MainTable.RecordNum; i++)
        {
            xs.Add(this.GetOne_(i));
        }

        return xs;
    }

    public WxMpMenu GetOne(int id)
    {
        this.ClearValuesAndFilter();

        this.MainTable.SetFilter("Id", id, "=");

        // GetOne_ is called with its default index 0, so only the first matching row is mapped.
        if (!this.GetOne())
        {
            return null;
        }

        var x = GetOne_();

        return x;
    }


    public bool Delete(int id)
    {
        bool bTransOpened = false;
        try
        {
            // The flag is passed by ref to BeginTrans and CommitTrans and then to EndTrans in
            // finally. The transaction is therefore ended on early false returns and on exceptions
            // as well.
            this.BeginTrans(ref bTransOpened);

            this.ClearValuesAndFilter();

            this.MainTable.SetFilter("Id", id, "=");

            if (!this.Delete())
            {
                return false;
            }

            //删除该子菜单
            this.ClearValuesAndFilter();

            // Removes the rows whose SuperId equals the deleted Id, in the same transaction. Only
            // direct children match, not deeper descendants.
            this.MainTable.SetFilter("SuperId", id, "=");

            if (!this.Delete())
            {
                return false;
            }

            return this.CommitTrans(ref bTransOpened);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in WxMpMenuRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTransOpened);
        }
    }

    /// <summary>
    /// 保存
    /// </summary>
    public bool Save(WxMpMenu x)
    {
        // These run before the try block, so an exception here reaches the caller instead of being
        // recorded with SetErr.
        this.ClearValuesAndFilter();
        SetValues_(x);

        bool bTransOpened = false;
        try
        {
            this.BeginTrans(ref bTransOpened);            
            // An Id of 0 marks an unsaved entry and leads to an insert. Any other Id updates the
            // existing row.
            if (x.Id == 0)
            {
                if (!this.Add())
                {
                    return false;
                }
                // Copies the key produced by Add back onto the object, for example from 0 to the
                // new row's Id. Id_ is left as it was.
                x.Id = this.MainTable.GetFldValue<int>("Id");
            }
            else
            {
                if (!this.Update())
                {
                    return false;
                }
            }

            return this.CommitTrans(ref bTransOpened);
        }
        catch (Exception ex)
        {
            this.SetErr("Error in WxMpMenuRepository.Save: " + ex.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(bTransOpened);
        }
    }


    /// <summary>
    /// Empty overrides. The typed mapping above is done by GetOne_ and SetValues_ instead.
    /// </summary>
    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

   

    #endregion
}
