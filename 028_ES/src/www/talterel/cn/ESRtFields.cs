/*
 * Holds a keyed collection of runtime fields. A field is looked up by name first, then either by
 * an "F" plus number form that goes to the id lookup, or by a case-insensitive alias. The whole
 * set can be written out as one Fields XML element.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace www.talterel.cn
{
    public class ESRtFields:BOList<ESRtField>
    {
        public ESRtField Item(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ESProgException("The key of field to be find can not be empty.");
            }
            if (this.ContainsKey(key))
            {
                return base.Item(key);
            }
            else
            {
                // A key that is not a name must start with F or f, or the method throws. For
                // example, "f12" resolves to ItemById(12).
                if (key.ToUpper().Substring(0, 1) != "F")
                {
                    throw new ESProgException(string.Format("Field {0} is not in the set of fields.", key));
                }
                else
                {
                    int i=0;
                    if (int.TryParse(key.Substring(1), out i))
                    {
                        return this.ItemById(i);
                    }
                }
            }
            // Reached when the text after F is not an integer, such as "Fx" or a bare "F", so the
            // caller gets null.
            return null;
        }

        /// <summary>
        /// 根据字段的名称和别名来查找, 先按名称, 然后按别名
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public ESRtField FindByNameOrAlias(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                throw new ESProgException("The key of field to be find can not be empty.");
            }
            if (this.ContainsKey(key))
            {
                return base.Item(key);
            }
            else
            {
                // Aliases are compared by ordinal value, ignoring case. The first field with a
                // matching alias wins, and fields with no alias are skipped.
                foreach (ESRtField f in this)
                {
                    if (!string.IsNullOrEmpty(f.Alias) && f.Alias.Equals(key, System.StringComparison.OrdinalIgnoreCase))
                    {
                        return f;
                    }
                }
            }
            return null;
        }

        public void Remove(string key)
        {
            if (string.IsNullOrEmpty(key))
            {
                return;
            }
            if (this.ContainsKey(key))
            {
                base.Remove(key);
            }
            else
            {
                // Unlike Item, this makes no F check: the first character is dropped whatever it
                // is. So "F5" tries RemoveById(5), and a tail that is not a number removes
                // nothing.
                int i = 0;
                if (int.TryParse(key.Substring(1), out i))
                {
                    RemoveById(i);
                }
            }
        }

        public void Add(ESRtField f)
        {
            // Registers the field under its Name, together with its Id.
            this.Add(f.Name, f, f.Id);
        }


        public bool Exists(string name)
        {
            return this.ContainsKey(name);
        }

        internal XmlElement GetXml(XmlDocument xmlDoc)
        {
            XmlElement flds = xmlDoc.CreateElement("Fields");
            // Appends one child per field, in enumeration order, each built by that field's
            // m_Info.
            foreach (ESRtField f in this)
            {
                flds.AppendChild(f.m_Info(xmlDoc));
            }

            return flds;
        }

        public void AddRange(ESRtFields flds)
        {
            for (int i = 0; i < flds.Count; i++)
            {
                this.Add(flds[i]);
            }
        }

    }
}
