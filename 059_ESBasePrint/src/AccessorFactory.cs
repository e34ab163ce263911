/*
 * Builds a local database accessor through cDBAccessorCreator for the given key, returning null
 * instead of throwing when creation fails.
 */
using System.Drawing.Printing;
using System.Drawing.Text;
using System.Windows.Forms;
using CLDBCommon;

internal static class AccessorFactory
{
    internal static IDBAccessor CreateLocalAccessor(string key = "_ESPrint")
    {
        try
        {
            cDBAccessorCreator dbaccfactory = new cDBAccessorCreator();
            return dbaccfactory.CreateAccessor_Local(key, null);
        }
        catch
        {
            return null;
        }
    }
}
