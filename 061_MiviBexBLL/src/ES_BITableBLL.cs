/*
 * Keeps static lookups from type codes to icon URLs and from relation codes to direction names.
 */
using System.Collections.Generic;
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;
using MiviBex.Biz.BIDBExecute;
using MiviBex.Biz.DWNT_New;

namespace MiviBex.BLL
{
    public class ES_BITableBLL
    {
        
        #region 字典
        /// <summary>
        /// Each URL is BaseConfig.IconUrl plus a file name, built once when the class is
        /// initialized; keys -1 and -2 select the structure icons, and keys 1 to 3 select the other
        /// three icons.
        /// </summary>
        public static Dictionary<int, string> IconDict = new Dictionary<int, string>()
        {
            {1,BaseConfig.IconUrl+"icon_table.png"},
            {2,BaseConfig.IconUrl+"icon_view.png"},
            {3,BaseConfig.IconUrl+"icon_file.png"},
            {-1,BaseConfig.IconUrl+"icon_structure_dataset.png"},
            {-2,BaseConfig.IconUrl+"icon_structure_table.png"}
        };

        static Dictionary<int, string> ReTypeDict = new Dictionary<int, string>()
        {
            {0,"Source"},
            {1,"Destination"}
        };

        #endregion

    }
}
