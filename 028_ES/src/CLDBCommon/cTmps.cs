/*
 * Keeps templates in a serializable BOList whose Add registers each template under its RtId and
 * ObjId.
 */
using System;

namespace CLDBCommon
{
    [Serializable]
    public class cTmps : BOList<cTmp>
    {
        /// <summary>
        /// 重载该方法，增加对ObjId和RtId索引的更新
        /// </summary>
        /// <param name="item"></param>
        public void Add(cTmp item)
        {
            base.Add(item.RtId, item, item.ObjId);
        }
    }
}
