using System;
/*-----------------------------------------
 * 函数功能：公共 设置类
 *-----------------------------------------*/

namespace BriroDor.Public
{
    /// <summary>公众设置类</summary>
    public class PubSet
    {
        #region AppItemToList(应用单个项目到列表)

        /// <summary>应用单个项目到列表(排除第一个,前或后的空字符)</summary>
        /// <param name="itemName">当前项目</param>
        /// <param name="itemList">项目列表</param>
        /// <param name="splitChar">分割字符</param>
        /// <param name="ignoreChkRepeat">是否忽略检查重复</param>
        public static string AppItemToList(string itemName, string itemList, string splitChar = ",", bool ignoreChkRepeat = false)
        {
            // An empty item leaves the list untouched, and an empty list becomes just the item.
            if (string.IsNullOrEmpty(itemName))
                return itemList;

            if (string.IsNullOrEmpty(itemList))
                itemList = itemName;
            else if (!ignoreChkRepeat || !(splitChar + itemList + splitChar).Contains(splitChar + itemName + splitChar))  //删除左右的分割字符，和操作项目左右的分割字符，包含的则不执行任何操作
                itemList += splitChar + itemName;

            return itemList;
        }

        #endregion

    } //End Class
}
