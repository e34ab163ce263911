/*
 * Keeps a list whose items can also be found by a case-insensitive string key and, optionally, by
 * a nonzero integer id. The key map stores each keyed item's position in the list. The id map
 * points ids to keys, so a lookup by id goes from id to key to position. The keyed add, insert and
 * remove methods shift the stored positions so they stay in step with the list.
 */
using System;
using System.Collections.Generic;

namespace ES.Kernel
{
    public abstract class BOList<T> : List<T>
    {
        private const int ErrCodeBase = 10100;
        /// <summary>
        /// Key comparison ignores case, so two keys differing only in letter case count as one key.
        /// Each value is the item's index in the list.
        /// </summary>
        private Dictionary<string, int> m_dict = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Maps a nonzero id to a key; AddId can point several ids at the same key.
        /// </summary>
        private Dictionary<int, string> m_dictNoKey2Id = new Dictionary<int, string>();
        private enum ErrCodeDefault
        {
            Undefined = -1,
            KeyExists = ErrCodeBase,
            KeyDoesNotExist = ErrCodeBase + 1,
        }

        public void Add(string key, T item, int id = 0)
        {
            if (m_dict.ContainsKey(key))
            {
               // The check runs before anything changes, so a duplicate key leaves the list and
               // both maps untouched; a duplicate id makes the dictionary throw before the item is
               // added.
               throw new ESProgException(string.Format("The key {0} already exists in set", key));
            }
            if (id != 0)
            {
                m_dictNoKey2Id.Add(id, key);
            }
            base.Add(item);
            // The new item is last, so with three items already present it is stored at position
            // 2.
            m_dict.Add(key, Count - 1);
        }

        /// <summary>
        /// add if not exists
        /// </summary>
        public void AddId(int id, string key)
        {
            // Id 0 stands for no id, and an id already present keeps its old key.
            if (id == 0)
            {
                return;
            }
            if(m_dictNoKey2Id.ContainsKey(id))
            {
                return;
            }
            m_dictNoKey2Id.Add(id, key);
        }

        public void Remove(string key)
        {
            if (!m_dict.ContainsKey(key))
            {
                return;
            }
            int iRemovedIndex = m_dict[key];
            base.RemoveAt(iRemovedIndex);
            m_dict.Remove(key);

            // Keys are copied first because changing a dictionary value while enumerating its Keys
            // throws. Removing position 1 from keys at 0, 1 and 2 turns the one at 2 into 1.
            string[] aryKey = new string[m_dict.Count];
            m_dict.Keys.CopyTo(aryKey, 0);
            foreach (string sKey in aryKey)
            {
                if (m_dict[sKey] > iRemovedIndex)
                {
                    m_dict[sKey]--;
                }
            }

            // If several ids map to the removed key, only the one last seen in the loop is
            // dropped.
            int iId = -1;
            foreach(int id in m_dictNoKey2Id.Keys)
            {
                if(m_dictNoKey2Id[id] == key)
                {
                    iId = id;
                }
            }
            if(iId >= 0)
            {
                m_dictNoKey2Id.Remove(iId);
            }
        }

        public void RemoveAt(int i)
        {
            T item = this[i];
            // A null item returns without removing anything.
            if (item == null)
            {
                return;
            }
            string key = "";
            // Only an entry added with a key is found here; an entry without one is removed from
            // the list alone, and the stored positions above it move down by one.
            foreach(KeyValuePair<string, int> pair in m_dict)
            {
                if(pair.Value == i)
                {
                    key = pair.Key;
                    break;
                }
            }

            if(!string.IsNullOrEmpty(key))
            {
                Remove(key);
            }
            else
            {
                base.RemoveAt(i);
                string[] aryKey = new string[m_dict.Count];
                m_dict.Keys.CopyTo(aryKey, 0);
                foreach (string sKey in aryKey)
                {
                    if (m_dict[sKey] > i)
                    {
                        m_dict[sKey]--;
                    }
                }
            }
        }

        public void RemoveById(int id)
        {
            if (!m_dictNoKey2Id.ContainsKey(id))
            {
                return;
            }
            string key = m_dictNoKey2Id[id];
            Remove(key);
        }

        /// <summary>
        /// Reads by position, so an index out of range throws as the list indexer does.
        /// </summary>
        public T Item(int i)
        {
            T item = base[i];
            return item;
        }

        public T Item(string key)
        {
            int index;
            // An unknown key returns the default value instead of throwing.
            if (!m_dict.TryGetValue(key, out index))
            {
                return default(T);
            }
            T item = base[index];
            return item;
        }
        
        public T ItemById(int id)
        {
            string key;
            if (!m_dictNoKey2Id.TryGetValue(id, out key))
            {
                return default(T);
            }
            return Item(key);
        }

        public bool ContainsKey(string key)
        {
            return m_dict.ContainsKey(key);
        }

        public bool ContainsId(int id)
        {
            return m_dictNoKey2Id.ContainsKey(id);
        }

        /// <summary>
        /// Declared with new, so it hides List.Clear; a call through a List&lt;T&gt; reference
        /// clears only the list and leaves both maps as they were.
        /// </summary>
        new public void Clear()
        {
            base.Clear();
            m_dict.Clear();
            m_dictNoKey2Id.Clear();
        }

        protected string GetErrMsg(int errcode, params string[] paras)
        {
            return ResourceExternal.ErrMsg(errcode, paras);
        }

        public void Insert(int index, T item, string key, int id = 0)
        {
            // An empty list, or an index at or past the end, turns the insert into a plain append.
            if(Count == 0 || index >= Count)
            {
                Add(key, item, id);
                return; 
            }

            if (m_dict.ContainsKey(key))
            {
               throw new ESProgException(string.Format("The key {0} already exists in set", key));
            }
            if (id != 0)
            {
                m_dictNoKey2Id.Add(id, key);
            }
            // A negative index is clamped to 0.
            if(index < 0)
            {
                index = 0;
            }
            
            // Positions at or above the index move up by one; inserting at 1 with keys at 0, 1 and
            // 2 moves them to 0, 2 and 3, and the new key takes 1.
            string[] aryKey = new string[m_dict.Count];
            m_dict.Keys.CopyTo(aryKey, 0);
            foreach (string sKey in aryKey)
            {
                if (m_dict[sKey] >= index)
                {
                    m_dict[sKey] ++;
                }
            }

            base.Insert(index, item);
            m_dict.Add(key, index);
        }
    }
}
