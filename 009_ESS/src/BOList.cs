using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Runtime.CompilerServices;
using ESS.Resource;

/// <summary>
/// A list that can be retrieved via both ordinal number and string key, used for BOTable and BODataSet
/// </summary>
/// <typeparam name="T"></typeparam>
public abstract class BOList<T> : List<T>
{
    private const int CdId = 10100;
    /// <summary>
    /// map between item key and the index in the BOList
    /// </summary>
    private Dictionary<string, int> keyIndexDict;

    private Dictionary<int, string> idKeyDict;
    /// <summary>
    /// add an item in the list
    /// </summary>
    /// <param name="key"></param>
    /// <param name="item"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void Add(string key, T item, int id = 0)
    {
        // The duplicate check comes before base.Add so a rejected key leaves the list and the map
        // in step.
        if (keyIndexDict.ContainsKey(key))
        {
            throw new ESProgException(string.Format("KeyInUse", key));
        }
        // An id of 0 means the item has no id and is never put in the id map.
        if (id != 0)
        {
            idKeyDict.Add(id, key);
        }
        base.Add(item);
        // After base.Add the new item sits at Count - 1.
        keyIndexDict.Add(key, Count - 1);
    }

    /// <summary>
    /// Assume the key for the id is already added. Only add the id
    /// </summary>
    /// <param name="id"></param>
    /// <param name="key"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void AddId(int id, string key)
    {
        // Id 0 is reserved for "no id"; an id already present keeps its first key and the call is
        // ignored.
        if (id == 0) return;
        if (idKeyDict.ContainsKey(id))
        {
            return;
        }
        idKeyDict.Add(id, key);
    }
    /// <summary>
    /// remove an item according to the key.
    /// </summary>
    /// <param name="key"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void Remove(string key)
    {
        if (!keyIndexDict.ContainsKey(key))
        {
            return;
        }
        int index = keyIndexDict[key];
        base.RemoveAt(index);
        keyIndexDict.Remove(key);
        // Copy the keys first, because changing dictionary values while enumerating Keys throws
        // InvalidOperationException under .NET Framework.
        string[] keys = new string[keyIndexDict.Count];
        keyIndexDict.Keys.CopyTo(keys, 0);
        foreach (string k in keys)
        {
            // Entries after the removed position move down by one, e.g. a=0, b=1, c=2 with b
            // removed leaves a=0, c=1.
            if (keyIndexDict[k] > index)
            {
                keyIndexDict[k] -= 1;
            }
        }

        int id = -1;

        // The id map only goes from id to key, so finding the id for a key means scanning every
        // entry.
        foreach (int k in idKeyDict.Keys)
        {
            if (idKeyDict[k] == key) { id = k; }
        }

        if (id >= 0)
        {
            idKeyDict.Remove(id);
        }

    }
    /// <summary>
    /// remove item by ordinal index
    /// </summary>
    /// <param name="i"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public new void RemoveAt(int i)
    {
        T record = base[i];
        // A null entry is left in place and nothing is removed.
        if (record == null) return;

        string key = "";
        // The key is found by scanning for the entry whose stored position equals i.
        foreach (KeyValuePair<string, int> keyindex in keyIndexDict)
        {
            if (keyindex.Value == i)
            {
                key = keyindex.Key;
                break;
            }
        }
        // Removing by key keeps the other keys' positions and the id map in step.
        if (!string.IsNullOrEmpty(key))
        {
            Remove(key);
            return;
        }

        base.RemoveAt(i);
    }

    /// <summary>
    /// remove item by id
    /// </summary>
    /// <param name="id"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void RemoveById(int id)
    {
        if (!idKeyDict.ContainsKey(id)) return;

        string key = idKeyDict[id];
        Remove(key);
    }

    /// <summary>
    /// Get item by Ordinal number
    /// </summary>
    /// <param name="i"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public T Item(int i)
    {
        T ds = base[i];
        return ds;
    }
    /// <summary>
    /// Get item by key
    /// </summary>
    /// <param name="key"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public T Item(string key)
    {
        int i;
        // A missing key gives default(T) rather than throwing, unlike Item(int), which throws on a
        // bad index.
        if (!keyIndexDict.TryGetValue(key, out i))
        {
            return default(T);
        }
        T ds = base[i];
        return ds;
    }
    /// <summary>
    /// Get item by id
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public T ItemById(int id)
    {
        string key;
        // An unknown id gives default(T); a known id is resolved through its key to the current
        // position.
        if (!idKeyDict.TryGetValue(id, out key))
        {
            return default(T);
        }
        return Item(key);
    }
    /// <summary>
    /// whether the key is in the BOList
    /// </summary>
    /// <param name="key"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool ContainsKey(string key)
    {
        return keyIndexDict.ContainsKey(key);
    }

    /// <summary>
    /// whether the id is in the BOList
    /// </summary>
    /// <param name="id"></param>
    /// <returns></returns>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public bool ContainsId(int id)
    {
        return idKeyDict.ContainsKey(id);
    }


    /// <summary>
    /// Resets this instance.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public new void Clear()
    {
        // All three are cleared together so no key or id is left pointing at a position that no
        // longer exists.
        base.Clear();
        keyIndexDict.Clear();
        idKeyDict.Clear();
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected string GetErrMsg(int errcode, params string[] paras)
    {
        return ResourceExternal.ErrMsg(errcode, paras);
    }


    #region "constructors"
    [MethodImpl(MethodImplOptions.NoInlining)]
    protected BOList()
    {
        ESS.Utilities.OPATH.Check();
        // Every member relies on both maps being created here; none of them checks for null.
        keyIndexDict = new Dictionary<string, int>();
        idKeyDict = new Dictionary<int, string>();
    }
    #endregion


    /// <summary>
    /// Insert item at index. Set id to 0 if no id is used
    /// </summary>
    /// <param name="index"></param>
    /// <param name="item"></param>
    /// <param name="key"></param>
    /// <param name="id"></param>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public void Insert(int index, T item, string key, int id = 0)
    {
        // An empty list or an index at or past the end appends, so Add's duplicate-key check and
        // id handling apply.
        if (Count == 0 || index >= Count)
        {
            Add(key, item, id);
            return;
        }

        if (keyIndexDict.ContainsKey(key))
        {
            throw new ESProgException(string.Format("KeyInUse", key));
        }
        if (id != 0)
        {
            idKeyDict.Add(id, key);
        }
        // A negative index is treated as the front of the list.
        if (index < 0) index = 0;
        // fix the post record key index
        string[] keys = new string[keyIndexDict.Count];
        // Snapshot the keys for the same reason as in Remove: values are rewritten inside the
        // loop.
        keyIndexDict.Keys.CopyTo(keys, 0);
        foreach (string k in keys)
        {
            // Shift before adding the new key, otherwise the new entry would be bumped too; e.g.
            // inserting at 1 into a=0, b=1 gives a=0, new=1, b=2.
            if (keyIndexDict[k] >= index)
            {
                keyIndexDict[k] += 1;
            }
        }
        // add in to the internal List of T
        base.Insert(index, item);
        // add in the new item key index
        keyIndexDict.Add(key, index);
    }
}
