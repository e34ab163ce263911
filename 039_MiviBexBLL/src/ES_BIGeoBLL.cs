/*
 * Static wrappers for ES_BIGeoModel records. Each CRUD method forwards its argument to ES_BIGeoDAL
 * along with the database name from ES_ApplicationBLL.GetDBName(0), and Add first replaces a null
 * GeoName or MapName with an empty string. GetZNode turns a list of geo records into a JSON array
 * of flat tree nodes, where pId links each node to its parent and only the record whose GeoId
 * equals selGeoId is checked.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;

namespace MiviBex.BLL
{
    public class ES_BIGeoBLL
    {
        

        #region 基本方法

        /// <summary>
        /// 增加一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Add(ES_BIGeoModel model)
        {
            
            // Null names become empty strings before the insert and the caller's model is changed
            // in place; Update applies no such default, so a null name given to Update reaches the
            // DAL as is.
            model.GeoName = model.GeoName ?? string.Empty;
            model.MapName = model.MapName ?? string.Empty;
            return ES_BIGeoDAL.Add(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 更新一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Update(ES_BIGeoModel model)
        {
            return ES_BIGeoDAL.Update(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 删除一条数据
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int Delete(int id)
        {
            return ES_BIGeoDAL.Delete(id, ES_ApplicationBLL.GetDBName(0));
        }
        
        /// <summary>
        /// 得到一个对象
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static ES_BIGeoModel Get(ES_BIGeoModel model)
        {
            return ES_BIGeoDAL.Get(model, ES_ApplicationBLL.GetDBName(0));
        }

        /// <summary>
        /// 获取列表
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static List<ES_BIGeoModel> GetList(ES_BIGeoModel model = null)
        {
            // The filter defaults to null, and a null filter is handed to the DAL unchanged.
            return ES_BIGeoDAL.GetList(model, ES_ApplicationBLL.GetDBName(0));
        }
        #endregion

        /// <summary>
        /// 获取层级Json
        /// </summary>
        /// <param name="list"></param>
        /// <param name="selGeoId"></param>
        /// <returns></returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetZNode(List<ES_BIGeoModel> list, int selGeoId)
        {
            // Each record maps to one node, with open and isParent always false. check is true
            // only where GeoId equals selGeoId: with selGeoId 5 and GeoIds 3, 5 and 7, the checks
            // are false, true, false. A selGeoId that matches no GeoId leaves every node
            // unchecked, and a null list makes Select throw ArgumentNullException.
            var zNodes = from c in list
                         select new
                         {
                             id = c.GeoId,
                             pId = c.ParentGeoId,
                             name = c.GeoName,
                             open = false,
                             isParent = false,
                             check = (c.GeoId == selGeoId) ? true : false
                         };
            // ToList runs the deferred query, so the serializer receives a built list of the
            // anonymous node objects.
            return ConvertHelper.ToJson(zNodes.ToList());
        }
        
        

    }
}
