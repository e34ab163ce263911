/*
 * Reports the result of saving a case: messages, a list of erroneous cells and a nested
 * calculation result. ToJson writes these into a Hashtable and leaves out the parts that are
 * unset.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    public class DataSaveCaseToMb : IClassSendToMb
    {
        /// <summary>
        /// 错误消息
        /// </summary>
        public string errDesc;
        /// <summary>
        /// 成功消息
        /// </summary>
        public string okDesc;
        /// <summary>
        /// 错误单元格列表
        /// </summary>
        public ArrayList errSpec;
        /// <summary>
        /// 现金流
        /// </summary>
        public DataRequestCalToMb dataCal;
        /// <summary>
        /// 其它信息
        /// </summary>
        public string tasksInfo;
        public string promptMsg;
        public string updId;            // 可能有用的值
        public bool promptNextSilent;   // 批量审批使用，仅在成功时弹框提示
        
        /// <summary>
        /// dataCal is created here, so ToJson always nests its output under "dataCal", even when
        /// nothing was calculated.
        /// </summary>
        public DataSaveCaseToMb()
        {
            errSpec = new ArrayList();
            dataCal = new DataRequestCalToMb();
        }

        /// <summary>
        /// Messages use two different tests. errDesc and okDesc are skipped when null or empty,
        /// while tasksInfo, promptMsg and updId are skipped only when null. For example, promptMsg
        /// "" is still sent as an empty string, but okDesc "" is dropped.
        /// </summary>
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            if(!string.IsNullOrEmpty(errDesc ))
                hs.Add("errDesc", errDesc);

            if (!string.IsNullOrEmpty(okDesc))
                hs.Add("okDesc", okDesc);

            if (errSpec.Count > 0)
                hs.Add("errSpec", errSpec);

            hs.Add("dataCal", dataCal.ToJson());

            if (tasksInfo != null)
                hs.Add("tasksInfo", this.tasksInfo);
            if (promptMsg != null)
                hs.Add("promptMsg", this.promptMsg);
            if (updId != null)
                hs.Add("updId", this.updId);
            return hs;
        }
    }
}
