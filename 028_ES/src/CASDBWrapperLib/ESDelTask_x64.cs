/*
 * Describes a delete-data automatic task: ESDelTask marks itself as DelData and holds an ordered
 * list of CESType_DelStep entries, each naming a form by RtId with an optional condition.
 * ESDelTasks collects such tasks.
 */
using CLDBCommon;
using System.Collections.Generic;

namespace CASDBWrapperLib
{
    public class CESType_DelStep
    {
        public bool HasCond;
        public string CondExp = "";
        public string CondSpec = "";
        public string RtId = "";
        /// <summary>The form the step deletes from (RtId).</summary>
        public string Operand { get { return RtId; } set { RtId = value; } }
        public int StepNo;
        internal int TaskId;
        internal int _rRow = 0;
    }

    public class ESDelTask : ESAutoTask
    {
        public ESDelTask()
        {
            TaskType = CESEnum_AutoTaskType.DelData;
        }

        // 删除数据的步骤
        public List<CESType_DelStep> Steps
        {
            get { return _steps; }
        }

        // 有多少个步骤
        public int StepCount
        {
            get { return _steps.Count; }
        }

        public CESType_DelStep Step(int i)
        {
            // An index at or past the end gives null instead of throwing.
            if (_steps.Count > i)
            {
                return _steps[i];
            }
            return null;
        }

        /// <summary>
        /// Steps hands out this same list, so steps added through it are what StepCount and Step
        /// see.
        /// </summary>
        private List<CESType_DelStep> _steps = new List<CESType_DelStep>();

        /// <summary>The form of the first step, the task's type and description as the task list shows them.</summary>
        public string TableId { get { return _steps.Count > 0 ? _steps[0].RtId : ""; } }
        /// <summary>
        /// Type and Explain pass through TaskType and Description.
        /// </summary>
        public CESEnum_AutoTaskType Type { get { return TaskType; } }
        public string Explain { get { return Description; } }
        public ESEnum.CESEnum_DeleteType DeleteType;
    }
    public class ESDelTasks : BOList<ESDelTask> { }
}
