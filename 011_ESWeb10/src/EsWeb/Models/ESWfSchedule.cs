/*
 * Turns the work item rows returned for a work item id into display nodes for a workflow schedule.
 * GetList asks the work item repository for the rows and the process id, asks the self-only ACL
 * repository whether the current user should see only their own items, filters the rows
 * accordingly, and folds consecutive rows with the same work item id into one WfNode. State
 * description placeholders are replaced with localized text from the resource manager.
 */
namespace EsWeb.Models
{
    using System.Collections.Generic;
    using System.Resources;

    /// <summary>
    /// 工作项迭代对象类
    /// </summary>
    public class ESWfSchedule
    {
        /// <summary>
        /// Current user id from login state, compared with each row's ComBy and UserId when only
        /// own items are shown; stays 0 with the parameterless constructor.
        /// </summary>
        private int m_iUserId;

        protected ResourceManager mRm = Resources.res.ResourceManager;

        /// <summary>
        /// 工作项数据库连接对象
        /// </summary>
        private WxWorkItemsRepository m_WxWorkItemsRepository = new WxWorkItemsRepository();

        private WxWfSelfAclUserRepository m_WxWfSelfAclUserRepository = new WxWfSelfAclUserRepository();

        public ESWfSchedule()
        {
        }

        public ESWfSchedule(CESTypeConnState st)
        {
            this.m_WxWorkItemsRepository = new WxWorkItemsRepository(st);
            this.m_WxWfSelfAclUserRepository = new WxWfSelfAclUserRepository(st);
            this.m_iUserId = st.loginInfo.userId;
        }

        /// <summary>
        /// 读工作项
        /// </summary>
        /// <param name="wiId">工作项ID</param>
        /// <returns>工作项数据结构</returns>
        public List<WfNode> GetList(string wiId, ref bool showSelf)
        {
            List<WfNode> nodes = new List<WfNode>();
            List<WorkItem> works = this.m_WxWorkItemsRepository.GetList(wiId);
            // i always equals nodes.Count, so nodes[i - 1] is the node being extended; cur and
            // curPri hold the WiId and PrevWi of the row that started it.
            int i = 0;
            string cur = "";
            string curPri = "";

            string piId = this.m_WxWorkItemsRepository.GetPiId(wiId);
            bool bShowSelf = this.m_WxWfSelfAclUserRepository.IsShowSelf(piId, m_iUserId);

            // showSelf是输出的参数
            showSelf = bShowSelf;
            foreach (WorkItem oItem in works)
            {
                // With the self-only flag set, a row is kept only if the current user completed it
                // or it is assigned to them; otherwise every row is kept.
                if (!bShowSelf || oItem.ComBy == m_iUserId || oItem.UserId == m_iUserId)
                {
                    if (cur.CompareTo(oItem.WiId) != 0 || cur.CompareTo("") == 0)
                    {
                        WfNode node = new WfNode();
                        cur = oItem.WiId;
                        curPri = oItem.PrevWi;
                        node.WiId = oItem.WiId;
                        node.TaskName = oItem.TaskName;
                        node.ToDoUser = oItem.toDoUser;
                        node.PrevWi = oItem.PrevWi;
                        node.WiDesc = oItem.WiDesc;
                        // A completion date is shown only for state 2 with a non-empty date; every
                        // other row gets an empty string.
                        if (oItem.State == 2 && oItem.ComDate.CompareTo("") != 0)
                        {
                            node.ComDate = oItem.ComDate;
                        }
                        else
                        {
                            node.ComDate = "";
                        }

                        node.ComByName = oItem.ComByName;
                        node.ComBy = oItem.ComBy;
                        node.WiType = oItem.WiType;
                        node.RcId = oItem.RcId;
                        node.State = oItem.State;
                        // The three exact tokens replace the whole text; other texts are searched
                        // for the remaining tokens in order, only the first token found is
                        // replaced and surrounding text is kept, e.g. "x %returned%" becomes "x "
                        // plus the R208 text.
                        switch (oItem.StateDesc)
                        {
                            case "%unfinished%":
                                node.StateDesc = oItem.StateDesc.Replace("%unfinished%", Util.GetString(this.mRm, "R115", "未完成"));
                                break;

                            case "%finished%":
                                node.StateDesc = oItem.StateDesc.Replace("%finished%", Util.GetString(this.mRm, "R114", "已完成"));
                                break;

                            case "%notdeal%":
                                node.StateDesc = oItem.StateDesc.Replace("%notdeal%", Util.GetString(this.mRm, "R210", "不需要处理"));
                                break;

                            default:
                                if (oItem.StateDesc.IndexOf("%staging%") >= 0)
                                {
                                    node.StateDesc = oItem.StateDesc.Replace("%staging%", Util.GetString(this.mRm, "R206", "暂存"));
                                }
                                else if (oItem.StateDesc.IndexOf("%returned%") >= 0)
                                {
                                    node.StateDesc = oItem.StateDesc.Replace("%returned%", Util.GetString(this.mRm, "R208", "被退回"));
                                }
                                else if (oItem.StateDesc.IndexOf("%opened%") >= 0)
                                {
                                    node.StateDesc = oItem.StateDesc.Replace("%opened%", Util.GetString(this.mRm, "R209", "被打开"));
                                }
                                else
                                {
                                    node.StateDesc = oItem.StateDesc;
                                }

                                break;
                        }

                        nodes.Add(node);
                        i = i + 1;
                    }
                    else
                    {
                        if (oItem.toDoUser.CompareTo("") != 0)
                        {
                            nodes[i - 1].ToDoUser = nodes[i - 1].ToDoUser + "," + oItem.toDoUser;
                        }

                        // PrevWi is compared with the value from the node's first row, and each
                        // differing value is appended with a comma, e.g. P1 then P2 gives "P1,P2".
                        if (oItem.PrevWi.CompareTo(curPri) != 0)
                        {
                            nodes[i - 1].PrevWi = nodes[i - 1].PrevWi + "," + oItem.PrevWi;
                        }
                    }
                }
            }

            return nodes;
        }
    }
}
