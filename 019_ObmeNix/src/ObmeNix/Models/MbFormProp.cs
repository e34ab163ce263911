using System.Web;

namespace ObmeNix.Models
{
    /// <summary>
    /// 数据录入表单的属性
    /// </summary>
    public class MbFormProp : ESBaseObj
    {
        public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        /// <summary>
        /// 唯一编码
        /// </summary>
        public string kk
        {
            get;
            set;
        }

        /// <summary>
        /// 严格规则的ID
        /// </summary>
        public string RtId
        {
            get;
            set;
        }

        /// <summary>
        /// 严格规则的名称
        /// </summary>
        public string RtName
        {
            get;
            set;
        }

        /// <summary>
        /// 当前步骤的ID
        /// </summary>
        public string RcId
        {
            get;
            set;
        }

        /// <summary>
        /// 工作ID
        /// </summary>
        public string WiId
        {
            get;
            set;
        }

        /// <summary>
        /// 缺省模板的严格规则ID
        /// 标记用
        /// </summary>
        public string DftRtId
        {
            get;
            set;
        }

        /// <summary>
        /// 表单只读
        /// </summary>
        public bool ReadOnly
        {
            get;
            set;
        }

        /// <summary>
        /// 新建数据表单
        /// </summary>
        public bool IsNewForm
        {
            get;
            set;
        }

        /// <summary>
        /// 人工规则
        /// </summary>
        public string ManualRules
        {
            get;
            set;
        }

        /// <summary>
        /// 可暂存工作
        /// </summary>
        public bool CanSaveTempWi
        {
            get;
            set;
        }

        /// <summary>
        /// 只读卡片
        /// </summary>
        public bool ReadOnlyTask
        {
            get;
            set;
        }

        /// <summary>
        /// 需要底部菜单
        /// </summary>
        public bool NeedBottomPopMenu
        {
            get
            {
                // The bottom menu is always needed when manual rules exist.
                if (string.IsNullOrEmpty(ManualRules))
                {
                    // With no manual rules, a form that can stash its work item and is not a
                    // read-only task also needs the menu.
                    if (!CanSaveTempWi || ReadOnlyTask
                        ) 
                    {
                        // Otherwise the menu shows only for an existing work item opened in a form
                        // that is not new; an empty WiId or a new form hides it.
                        return (!string.IsNullOrEmpty(WiId) && !IsNewForm);
                    }
                }

                // Reached when manual rules are set, or when stashing is allowed and the task is
                // not read-only.
                return true;
            }
           
        }

        /// <summary>
        /// 选项：可更新
        /// 引擎赋值
        /// </summary>
        public bool CanUpdate
        {
            get;
            set;
        }

        /// <summary>
        /// 选项：可删除明细表记录
        /// 引擎赋值
        /// </summary>
        public bool CanDeleteDetails
        {
            get;
            set;
        }

        /// <summary>
        /// 选项：可退回
        /// 引擎赋值
        /// </summary>
        public bool CanUntreadWi
        {
            get;
            set;
        }

        /// <summary>
        /// 表单查询
        /// </summary>
        public bool QryOnly
        {
            get;
            set;
        }

        /// <summary>
        /// 直接插入
        /// </summary>
        public bool DirectFill
        {
            get;
            set;
        }

        /// <summary>
        /// 方案展示方式  列表优先 或者 第一个场景优先
        /// </summary>
        public Enum_ScenarioShowType ScenarioShowType
        {
            get;
            set;
        }

        /// <summary>
        /// 方案布局
        /// </summary>
        public Enum_ScenarioLayout ScenarioLayout
        {
            get;
            set;
        }
    }
}
