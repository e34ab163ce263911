// Codes of ES_AutoTask.SchType and ES_TaskSche.State as the task repositories write them
// (ESAutoTaskRepo: SchType 1 when the task has a schedule; a schedule row is 0 until it has run).

public enum ESEnum_SysAutoTaskSchType
{
    Frequency = 1
}

public enum ESEnum_SchTaskState
{
    SchTaskState_NotProcessed = 0
}
