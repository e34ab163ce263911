/*
 * Stores MbMenu objects as base objects of type objMbMenu in the main table, each joined
 * one-to-one with an ES_MbMenu row keyed by MenuId. Reads set filters, load rows through the base
 * GetList or GetOne, and map each row with _GetBO. _GetBO fills the common fields through _GetBO0
 * first and then the menu fields. Save stamps the object type and picks _Add or _Update by
 * ExistsInDB, both built on _SetBO. Save, Delete, ResetMenu and UpdateAcl each run inside
 * BeginTrans and CommitTrans, with EndTrans in finally.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Common;
using CLDBCommon;

namespace ES.BusinessObject
{
    public class MbMenuRepo : cBORepo
    {
        #region ==========覆盖===========
        protected override void Init_()
        {
            base.Init_();
            #region ES_MbMenu表
            AddSubTable("ES_MbMenu", relaType: BOSet.Enum_RelaType.One2One);
            AddFldInSub("ES_MbMenu", "MenuId", ESDataTypes.eInteger, "", "", 0, true);  //菜单Id
            AddFldInSub("ES_MbMenu", "MenuName", ESDataTypes.eString);  //菜单名称
            AddFldInSub("ES_MbMenu", "Icon", ESDataTypes.eString);
            AddFldInSub("ES_MbMenu", "Valid", ESDataTypes.eInteger);  //是否有效
            AddFldInSub("ES_MbMenu", "OrdNum", ESDataTypes.eInteger);  //菜单顺序
            AddFldInSub("ES_MbMenu", "BuiltIn", ESDataTypes.eInteger);  //是否内建菜单
            AddFldInSub("ES_MbMenu", "MenuType", ESDataTypes.eInteger);  //菜单种类，首页菜单，一般菜单，相关信息菜单，我的待办
            AddFldInSub("ES_MbMenu", "Url", ESDataTypes.eString);
            AddFldInSub("ES_MbMenu", "ResId", ESDataTypes.eInteger);
            AddFldInSub("ES_MbMenu", "UseAuth", ESDataTypes.eInteger);
            AddFldInSub("ES_MbMenu", "Visitor", ESDataTypes.eInteger);  //识别游客类型用户

            // This key pairs the main object's ObjId with MenuId, which is why Delete filters
            // ObjId by the menu's MenuId.
            AddFk("ES_MbMenu", "ObjId", "MenuId", BOSet.Enum_DelAction.cascade, BOSet.Enum_DelAction.none);
            #endregion
        }
        #endregion
        #region ==========构造函数==========
        public MbMenuRepo()
            : base()
        {
            Init_();
        }

        /// <summary>
        /// Chaining to this() runs Init_ before Connect.
        /// </summary>
        public MbMenuRepo(CESTypeConnState connState)
            : this()
        {
            this.Connect(connState);
        }
        #endregion
        #region =========工具方法============
        /// <summary>
        /// Valid, UseAuth and Visitor are stored as integers, and only the value 1 becomes true, so
        /// 2 or -1 read as false. _menuId takes the loaded MenuId, and _SetBO passes it back next
        /// to MenuId.
        /// </summary>
        MbMenu _GetBO(int index = 0, bool withAcl = false, bool withObjProp = false)
        {
            MbMenu ret = new MbMenu();
            cBO main = ret;
            this._GetBO0(ref main, index, withAcl, withObjProp);//获取默认信息

            var tbmenu = this.SubTable("ES_MbMenu");
            ret.MenuId = tbmenu.GetFldValue<int>("MenuId", index, false);
            ret._menuId = ret.MenuId;
            ret.ExistsInDB = true;
            ret.MenuName = tbmenu.GetFldValue<string>("MenuName", index, false);
            ret.Icon = tbmenu.GetFldValue<string>("Icon", index, false);
            ret.Valid = tbmenu.GetFldValue<int>("Valid", index, false) == 1;
            ret.OrdNum = tbmenu.GetFldValue<int>("OrdNum", index, false);
            ret.BuiltIn = tbmenu.GetFldValue<int>("BuiltIn", index, false);
            ret.MenuType = (MbMenuType)tbmenu.GetFldValue<int>("MenuType", index, false);
            ret.Url = tbmenu.GetFldValue<string>("Url", index, false);
            ret.ResId = tbmenu.GetFldValue<int>("ResId", index, false);
            ret.UseAuth = tbmenu.GetFldValue<int>("UseAuth", index, false) == 1;
            ret.Visitor = tbmenu.GetFldValue<int>("Visitor", index, false) == 1;

            return ret;
        }

        /// <summary>
        /// Mirrors _GetBO for writing. Valid and Visitor are written as 1 or 0, and MenuType as its
        /// integer.
        /// </summary>
        void _SetBO(MbMenu x, int index = 0, bool withAcl = false, bool withObjProp = false)
        {
            cBO main = x;
            this._SetBO0(ref main, withAcl, withObjProp);//设置默认信息
            var tbmenu = this.SubTable("ES_MbMenu");

            tbmenu.SetFldValue("MenuId", x.MenuId, x._menuId, index);
            tbmenu.SetFldValue("MenuName", x.MenuName, index);
            tbmenu.SetFldValue("Icon", x.Icon, index);
            tbmenu.SetFldValue("Valid", x.Valid ? 1 : 0, index);
            tbmenu.SetFldValue("OrdNum", x.OrdNum, index);
            tbmenu.SetFldValue("BuiltIn", x.BuiltIn, index);
            tbmenu.SetFldValue("MenuType", (int)x.MenuType, index);
            tbmenu.SetFldValue("Url", x.Url, index);
            tbmenu.SetFldValue("ResId", x.ResId, index);
            tbmenu.SetFldValue("UseAuth", x.UseAuth, index);
            tbmenu.SetFldValue("Visitor", x.Visitor ? 1 : 0, index);
        }
        #endregion
        #region ==============增删改查=================
        /// <summary>
        /// The ObjType filter limits the rows to menus, and ES_MbMenu is named in GetList as the
        /// joined table. The method returns null on a failed read and otherwise a list sorted
        /// stably by OrdNum.
        /// </summary>
        public List<MbMenu> GetAll()
        {
            ClearValuesAndFilter();
            MainTable.SetFilter("ObjType", CESEnum_objType.objMbMenu);//识别菜单对象

            if (!base.GetList(true, false, "", false, "", "ES_MbMenu"))//获取所有菜单，并取得其acl
            {
                return null;
            }

            List<MbMenu> lis = new List<MbMenu>();
            for (int i = 0; i < MainTable.RecordNum; i++)
            {
                var menu = this._GetBO(i);
                lis.Add(menu);
            }
            return lis.OrderBy(x => x.OrdNum).ToList();
        }

        public MbMenu GetOne(int menuId, bool withAcl = false)
        {
            MbMenu ret = new MbMenu();
            this.ClearValuesAndFilter();
            var tbmenu = this.SubTable("ES_MbMenu");
            tbmenu.SetFilter("MenuId", menuId);
            MainTable.SetFilter("ObjType", CESEnum_objType.objMbMenu);//识别菜单对象

            // With withAcl, the join also names ES_Acl and ES_AclDept, and withAcl is passed on to
            // _GetBO.
            string joinStr = withAcl ? "ES_Acl,ES_AclDept,ES_MbMenu" : "ES_MbMenu";

            if (!base.GetOne(false, joinStr))//获取该菜单信息，并获取其Acl
            {
                return null;
            }
            ret = this._GetBO(0, withAcl: withAcl);
            return ret;
        }

        #region ---------------------保存和删除-------------------------
        public bool Save(MbMenu menu)
        {
            bool bLocalTrans = false;
            try
            {                
                // Set before the add-or-update choice, so both paths write the menu object type.
                menu.ObjType = CESEnum_objType.objMbMenu;//菜单在整个系统中的对象类型
                this.ClearValuesAndFilter();
                this.BeginTrans(ref bLocalTrans);

                if (!menu.ExistsInDB)//不存在，加入
                {
                    this._Add(menu);
                }
                else//存在，更新
                {
                    this._Update(menu);
                }

                return this.CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbMenuRepo.Save:" + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }

        /// <summary>
        /// Unlike range saving, no id is drawn here: _SetBO writes x.MenuId as it stands. Once Add
        /// succeeds, RefreshByDB_ marks x as stored.
        /// </summary>
        void _Add(MbMenu x)
        {
            this._SetBO(x);
            if (!this.Add(true))
            {
                this.ThrowError(this.ErrInfo);
            }
            x.RefreshByDB_();
        }

        void _Update(MbMenu x)
        {
            this._SetBO(x);
            if (!this.Update(true, "ES_MbMenu", true))
            {
                this.ThrowError(this.ErrInfo);
            }
        }



        /// <summary>
        /// Matches on ObjId equal to MenuId plus the menu type. If Delete returns false, the method
        /// returns before CommitTrans.
        /// </summary>
        public bool Delete(MbMenu x)
        {
            bool bLocalTrans = false;
            try
            {
                this.BeginTrans(ref bLocalTrans);
                this.ClearValuesAndFilter();
                MainTable.SetFilter("ObjId", x.MenuId);
                MainTable.SetFilter("ObjType", CESEnum_objType.objMbMenu);
                if (!this.Delete(true, true, true))
                {
                    return false;
                }
                return this.CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbMenuRepo.Delete: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }

        /// <summary>
        /// 重置系统定义的菜单
        /// </summary>
        /// <returns></returns>
        public bool ResetMenu()
        {
            // Clears earlier errors so that a false result reflects this call.
            this.ClearErr();
            bool bLocalTrans = false;
            try
            {
                this.BeginTrans(ref bLocalTrans);
                //将不是系统定义的菜单都删除
                this.ClearValuesAndFilter();
                MainTable.SetFilter("ObjType", CESEnum_objType.objMbMenu);
                var tb = this.SubTable("ES_MbMenu");
                // BuiltIn 0 selects the menus that are not built in. GetList loads them, and
                // Delete(false, ...) then removes them.
                tb.SetFilter("BuiltIn", 0);
                this.GetList();

                if (!this.Delete(false, true, true))
                {
                    return false;
                }

                //将定义系统菜单的 OrdNum、Valid还原到默认
                string sql = "update ES_MbMenu set OrdNum=0, Valid=1";
                // There is no WHERE clause, so this resets every ES_MbMenu row left after the
                // delete. For example, a built-in menu with OrdNum 5 and Valid 0 goes back to 0
                // and 1.
                m_oDba.ExecSql(ref sql);

                return this.CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbMenuRepo.ResetMenu: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }

        #endregion
        #region ----------------------------修改授权信息------------------------------------
        /// <summary>
        /// Writes only UseAuth, to the ES_MbMenu row with a matching MenuId, then updates the ACL
        /// through UpdAcl. Both run in one transaction, so a false from either returns before
        /// CommitTrans.
        /// </summary>
        public bool UpdateAcl(MbMenu x)
        {
            bool bLocalTrans = false;
            try
            {
                this.BeginTrans(ref bLocalTrans);

                cBO bo = x;
                var tb = this.SubTable("ES_MbMenu");
                tb.SetFldValue("UseAuth", x.UseAuth);
                tb.SetFilter("MenuId", x.MenuId);
                if (!tb.Update2DB(-1,"MenuId","UseAuth"))
                {
                    this.SetErr(tb.ErrInfo);
                    return false;
                }

                if (!this.UpdAcl(ref bo))//更新权限
                {
                    return false;
                }

                return this.CommitTrans(ref bLocalTrans);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbMenuRepo.UpdateAcl: " + ex.Message, CESEnum_ErrType.Customed);
                return false;
            }
            finally
            {
                this.EndTrans(bLocalTrans);
            }
        }
        #endregion

        #endregion
        #region =========覆盖======
        /// <summary>
        /// Empty: menu rows are mapped by _GetBO and _SetBO instead.
        /// </summary>
        protected override void GetBO_()
        {
        }

        protected override void SetBO_()
        {
        }
        #endregion
    }
}
