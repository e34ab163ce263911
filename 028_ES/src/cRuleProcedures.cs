/*
 * Declares a named list type for cRuleProcedure items, adding no members.
 */
using System.Xml.Serialization;
using System.Collections.Concurrent;
using NPOI.HPSF;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

public class cRuleProcedures : BOList<cRuleProcedure> { }
