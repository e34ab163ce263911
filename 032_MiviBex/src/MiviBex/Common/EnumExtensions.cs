using System;
using System.ComponentModel;

namespace MiviBex.Common
{
    public static class EnumExtensions
    {
        /// <summary>
        /// The [Description] of an enum value; without one, its name (or null when nameInstead is
        /// false).
        /// </summary>
        public static string GetDescription(this Enum value, bool nameInstead = true)
        {
            string name = Enum.GetName(value.GetType(), value);
            if (name == null)
                return nameInstead ? value.ToString() : null;
            var attr = Attribute.GetCustomAttribute(value.GetType().GetField(name), typeof(DescriptionAttribute)) as DescriptionAttribute;
            return attr != null ? attr.Description : (nameInstead ? name : null);
        }
    }
}
