using System;

// ObmeNix hides some of its strings (WiDealer's table and field names, the resource keys of LocalizedStrings) behind
// look-ups that are not in the repository. These members only let the files that call them build: they decode
// nothing, and a call fails, saying which look-up it stands for.
namespace eibMRcQ0Ks0IoRspGg
{
    internal static class e4C95TCrIaf4yGe7oL
    {
        internal static string e6ehhpDAp(int id)
        {
            throw new NotSupportedException("hidden string " + id + " (e4C95TCrIaf4yGe7oL.e6ehhpDAp): its table is not in the repository");
        }
    }
}

namespace KeyTable
{
    internal static class ResourceKeys
    {
        internal static string GetKey(int id)
        {
            throw new NotSupportedException("hidden resource key " + id + " (KeyTable.ResourceKeys.GetKey): its table is not in the repository");
        }
    }
}
