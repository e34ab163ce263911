/*
 * Keeps each logged-in user's custom ordering of items (RcId) within a group (RtId) in
 * ES_CustomOrd, one row per item with an integer Ord. Moving items to the top gives them the
 * highest values. UpdOrd works out the new Ord values in a dictionary, deletes the rows it
 * replaces and inserts the dictionary as new rows, all in one transaction. ResetOrd clears a whole
 * group and DeleteOrd removes chosen items. Each method filters its rows by st.loginInfo.userId.
 */
using CLDBCommon;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;

/// <summary>
/// Summary description for ESCustomOrdRepo
/// </summary>
public class ESCustomOrdRepo : BOSet
{
	public ESCustomOrdRepo()
	{
        Init_();
	}
    protected override void Init_()
    {
        SetMainTable("ES_CustomOrd", "");
        AddFldInMain("UserId", ESDataTypes.Int);
        // RtId and RcId are NVarChar columns of length 20.
        AddFldInMain("RtId", ESDataTypes.NVarChar, strLen: 20);
        AddFldInMain("RcId", ESDataTypes.NVarChar, strLen: 20);
        AddFldInMain("Ord", ESDataTypes.Int);
    }

    protected override void GetBO_()
    {
    }

    protected override void SetBO_()
    {
    }

    #region Public Methods
   
    /// <summary>
    /// 更新排序指标，当isTop为true时，使用顶级排序，否则使用底级排序
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="rcIds"></param>
    /// <param name="isTop"></param>
    /// <returns></returns>
    public bool UpdOrd(string rtId, List<string> rcIds, bool isTop)
    {
        bool mustCommit = false;
        try
        {
            BeginTrans(ref mustCommit);
            ClearValuesAndFilter();
            // Every row read, deleted or added below belongs to the current login's user id.
            int uid = st.loginInfo.userId;

            Dictionary<string, int> dic = new Dictionary<string, int>();
            if (isTop)
            {
                MainTable.SetFilter("UserId", uid);
                MainTable.SetFilter("RtId", rtId);
                // The group's highest Ord is read before any delete, so the moved items land above
                // every remaining row.
                if (!MainTable.GetOne("Max(Ord) as Ord"))
                {
                    ThrowError(MainTable.ErrInfo);
                }
                int nord = MainTable.GetFldValue<int>("Ord");
                nord = nord + rcIds.Count;
                foreach (string rid in rcIds)
                {
                    // Each moved item's old row is removed so it can be added again with its new
                    // value.
                    MainTable.SetFilter("RcId", rid);
                    MainTable.Delete();
                }
                ClearValuesAndFilter();

                // Example: max Ord 5 and rcIds [a, b] give nord 7, then a=7 and b=6, so the first
                // item ends on top. A repeated id in rcIds makes dic.Add throw, and the catch
                // returns false.
                foreach (string rid in rcIds)
                {
                    dic.Add(rid, nord);
                    nord--;
                }
            }
            else
            {
                #region 底级：更新排序指标规则:
                MainTable.SetFilter("UserId", uid);
                MainTable.SetFilter("RtId", rtId);
                MainTable.GetList();
                if (MainTable.RecordNum == 0)
                {
                    // With no stored rows, the items get Count down to 1 in the given order: [a,
                    // b, c] gives 3, 2, 1.
                    int nord = rcIds.Count;
                    foreach (string rid in rcIds)
                    {
                        dic.Add(rid, nord);
                        nord--;
                    }
                }
                else
                {
                    var existCsr = new Dictionary<string, int>();
                    for (int i = 0; i < MainTable.RecordNum; i++)
                    {
                        // A repeated RcId among the stored rows would make Add throw.
                        existCsr.Add(MainTable.GetFldValue<string>("RcId", i), MainTable.GetFldValue<int>("Ord", i));
                    }

                    // When the given items are exactly the stored set, the given order simply
                    // replaces the old one.
                    if (existCsr.Count == rcIds.Count && rcIds.Where(m => !existCsr.ContainsKey(m)).Count() == 0) //说明记录集里没有替身的条目，这里就简单处理了，采用剩下的全删除
                    {
                        int nord = rcIds.Count;
                        foreach (string rid in rcIds)
                        {
                            dic.Add(rid, nord);
                            nord--;
                        }
                    }
                    else
                    {
                        List<string> tP = new List<string>();
                        List<int> nP = new List<int>();
                        int tt = 0;
                        foreach (string rid in rcIds) //对于替身的条目，它们排在免替身的条目后面
                        {
                            // Items that are not stored yet get placeholder values -1, -2 and so
                            // on. These are below every stored value, which this code always
                            // numbers from 1 up.
                            if (!existCsr.ContainsKey(rid))
                            {
                                tt--;
                                existCsr.Add(rid, tt);
                            }
                            tP.Add(rid);
                            nP.Add(existCsr[rid]);
                        }
                        // The given items keep the set of slots they held, sorted high to low and
                        // handed out in the given order. Example: stored x=3, a=2, b=1 and rcIds
                        // [b, c]. c gets -1, the slots [1, -1] go to b and c, and renumbering
                        // gives x=4, a=3, b=2, c=1.
                        nP.Sort();
                        nP.Reverse();

                        for (int j = 0; j < tP.Count; j++)
                        {
                            existCsr[tP[j]] = nP[j];
                        }

                        int nord = existCsr.Count;
                        // Renumbers every entry from Count down to 1 by descending value, which
                        // removes gaps and negative placeholders.
                        foreach (string rid in existCsr.Keys.OrderByDescending((m) => { return existCsr[m]; }))
                        {
                            dic.Add(rid, nord);
                            nord--;
                        }
                    }

                    #region 删除旧的排序指标记录

                    // The UserId and RtId filters are still set, so this removes every stored row
                    // of the group before the whole set is inserted again.
                    MainTable.Delete();
                    ClearValuesAndFilter();

                    #endregion
                }
                #endregion
            }

            #region 创建记录，添加到dba缓存
            // Adds one new row per dictionary entry. Each row takes its Ord from the dictionary,
            // so the order of the keys does not matter.
            MainTable.AddNewRecord(dic.Count);
            int rNo = 0;
            foreach (string rid in dic.Keys)
            {
                MainTable.SetFldValue("UserId", uid, rNo);
                MainTable.SetFldValue("RtId", rtId, rNo);
                MainTable.SetFldValue("RcId", rid, rNo);
                MainTable.SetFldValue("Ord", dic[rid], rNo);
                rNo++;
            }
            if (!Add(commit: true))
            {
                ThrowError(ErrInfo);
            }
            #endregion

            return CommitTrans(ref mustCommit);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESCustomOrdRepo.UpdOrd:" + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(mustCommit);
        }
    }

    /// <summary>
    /// 重置排序指标，移除关系类型rtId下的所有排序条目
    /// </summary>
    /// <param name="rtId"></param>
    /// <returns></returns>
    public bool ResetOrd(string rtId)
    {
        bool mustCommit = false;
        try
        {
            BeginTrans(ref mustCommit);
            ClearValuesAndFilter();
            int uid = st.loginInfo.userId;
            MainTable.SetFilter("UserId", uid);
            MainTable.SetFilter("RtId", rtId);
            // Deletes every row of the group for this user.
            if (!MainTable.Delete())
            {
                ThrowError(MainTable.ErrInfo);
            }

            return CommitTrans(ref mustCommit);
        }
        catch(System.Exception ex)
        {
            SetErr("Error in ESCustomOrdRepo.ResetOrd:" + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(mustCommit);
        }
    }


    /// <summary>
    /// 移除关系列表
    /// </summary>
    /// <param name="rtId"></param>
    /// <param name="rcIds"></param>
    /// <returns></returns>
    public bool DeleteOrd(string rtId, List<string> rcIds)
    {
        bool mustCommit = false;
        try
        {
            BeginTrans(ref mustCommit);
            ClearValuesAndFilter();
            int uid = st.loginInfo.userId;
            MainTable.SetFilter("UserId", uid);
            MainTable.SetFilter("RtId", rtId);

            // Each pass sets RcId and deletes that item's row within the user's group.
            foreach (string rid in rcIds)
            {
                MainTable.SetFilter("RcId", rid);
                if (!MainTable.Delete())
                {
                    ThrowError(MainTable.ErrInfo);
                }
            }
            return CommitTrans(ref mustCommit);
        }
        catch (System.Exception ex)
        {
            SetErr("Error in ESCustomOrdRepo.DeleteOrd:" + ex.Message);
            return false;
        }
        finally
        {
            EndTrans(mustCommit);
        }
    }
    #endregion
}
