/*
 * Serializable collection of ESInitDataTask items, filled by the repository's list loaders.
 */
using System;

[Serializable()]
public class ESInitDataTasks : BOList<ESInitDataTask>
{
    public ESInitDataTasks()
    {
    }
}
