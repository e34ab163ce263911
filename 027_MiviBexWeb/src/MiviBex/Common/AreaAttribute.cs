/*
 * Attribute that accepts an area name but stores nothing from it.
 */
using System;

namespace MiviBex.Common
{
    public class AreaAttribute : Attribute
    {
        public AreaAttribute(string name){}
    }
}
