using TR = Framework.Util.DbHashtable;

using System.Data.OleDb;
using System.Data.Common;


using Framework.Base;
using Framework.Util;
using Framework.Control;
using Framework.Main;
using Framework.Main.Base;
using Framework.Main.Muti;
using Framework.Main.DB;

using Framework.Util.DrawLib;
using Framework.Util.StdMap;
using Framework.Util.Xml;
using Framework.Util.DrawLib.Figure;

using Framework.Main.Rule;
using Framework.Main.Job;
using Framework.Main.Job.Doc;
/// <summary>
/// Typed list of cRuleQry items; all list behaviour comes from BOList, this class adds no members
/// of its own.
/// </summary>
public class cRuleQrys : BOList<cRuleQry> {
    /// <summary>
    /// Empty constructor creates an empty list.
    /// </summary>
    public cRuleQrys() {
    }
}
