/*
 * Builds SQL text for the BI table layer. One static helper assembles a qualified table name whose
 * shape depends on the database type, and a public method builds a median query from group-by
 * expressions, a field and a table. Both join their inputs with text fragments fetched by number
 * from FrIjFp3GZxrgQNl1ds.XU3RWLyrqS, so those fragments set the exact syntax. The methods share
 * no state. FixInvalidClassId only passes the current database name to the data layer and returns
 * its integer result.
 */
using MiviBex.Common;
using MiviBex.DAL;
using MiviBex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Web;
using TsYBTD0tckDDkr1FXR;

namespace MiviBex.BLL
{
    public partial class ES_BITableBLL
    {
        /// <summary>
        /// Appends name pieces in the order database, schema, qualifier, table, but each DBMS
        /// branch keeps only some of them. A null piece joined with + becomes empty, and the result
        /// starts empty, so a type that matches no branch still falls to default.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string GetQualifiedTableName(CESEnum_DBMSType dbmsType, string dbName, string tableName, string qualifier, string schemaName)
        {
            string result = "";
            switch (dbmsType)
            {
                case CESEnum_DBMSType.MSSQL:
                    {
                        // For MSSQL the database piece is optional. With dbName empty and schema
                        // "dbo", the result starts directly with the schema piece, and the schema
                        // piece is added even when it is empty.
                        if (!string.IsNullOrEmpty(dbName))
                        {
                            result = FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19820) + dbName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19826);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19834) + schemaName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19840);
                        if (!string.IsNullOrEmpty(qualifier))
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19848) + qualifier + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19854);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19860) + tableName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19868);
                        break;
                    }
                // Kingase and DM share one three-slot format (database, schema, table), so any
                // qualifier is ignored here.
                case CESEnum_DBMSType.Kingase:
                case CESEnum_DBMSType.DM:
                    {
                        result = string.Format(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19874), dbName, schemaName, tableName);
                        break;
                    }
                // OceanusBASE keeps only database and table, and drops both schema and qualifier.
                case CESEnum_DBMSType.OceanusBASE:
                    {
                        result = string.Format(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(19964), dbName, tableName);
                        break;
                    }
                // MySQL and OceanBase never use schemaName. The database piece is always added,
                // even when dbName is empty.
                case CESEnum_DBMSType.MySQL:
                case CESEnum_DBMSType.OceanBase:
                    {
                        result = FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20044) + dbName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20050);
                        if (!string.IsNullOrEmpty(qualifier))
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20060) + qualifier + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20066);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20072) + tableName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20080);
                        break;
                    }
                // GBase has the same piece order as MySQL but uses its own fragments.
                case CESEnum_DBMSType.GBase:
                    {
                        result = FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20086) + dbName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20092);
                        if (!string.IsNullOrEmpty(qualifier))
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20102) + qualifier + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20108);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20114) + tableName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20122);
                        break;
                    }
                // For PG, database and schema come from one format call, and the optional
                // qualifier and table are appended after it.
                case CESEnum_DBMSType.PG:
                    {
                        result = string.Format(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20128), dbName, schemaName);
                        if (!string.IsNullOrEmpty(qualifier))
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20154) + qualifier + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20160);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20166) + tableName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20174);
                        break;
                    }
                // Calcite follows the database, optional qualifier, table shape and ignores
                // schemaName.
                case CESEnum_DBMSType.Calcite:
                    {
                        result = FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20180) + dbName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20186);
                        if (!string.IsNullOrEmpty(qualifier))
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20196) + qualifier + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20202);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20208) + tableName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20216);
                        break;
                    }
                // Any other DBMS type also uses schemaName. When it is empty, a fixed fragment is
                // appended where the schema piece would go.
                default:
                    {
                        result = FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20222) + dbName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20228);
                        if (string.IsNullOrEmpty(schemaName))
                        {
                            result += FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20236);
                        }
                        else
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20242) + schemaName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20248);
                        }
                        if (!string.IsNullOrEmpty(qualifier))
                        {
                            result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20254) + qualifier + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20262);
                        }
                        result = result + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20268) + tableName + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20276);
                        break;
                    }
            }
            return result;
        }

        /// <summary>
        /// Reads the database name from ES_ApplicationBLL at call time, so the DAL works on
        /// whichever database the application currently reports.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static int FixInvalidClassId() => ES_BITableDAL.FixInvalidClassId(ES_ApplicationBLL.GetDBName());
        /// <summary>
        /// Builds one text piece per group-by entry and joins them into mdSql. It then cuts the
        /// tail and places that text, the cleaned field and the table into a single format string.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GenMedianSql(List<string> groupbyMedianList, string fldName, string table)
        {
            string mdSql = "";
            foreach (var gby in groupbyMedianList)
            {
                // An entry that contains the marker fragment is inserted four times: twice
                // unchanged and twice after a fragment replacement, each time with a different
                // replacement pair.
                if (gby.Contains(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20282)))
                {
                    mdSql += gby.Replace(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20302), FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20312)) + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20324) + gby + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20334) + gby.Replace(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20348), FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20358)) + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20370) + gby + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20380);
                }
                else
                {
                    // Any other entry is trimmed and has one fragment removed, and the cleaned
                    // value gbyl is then inserted four times.
                    string gby1 = gby.Trim().Replace(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20394), "");
                    mdSql += FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20402) + gby1 + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20412) + gby1 + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20426) + gby1 + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20446) + gby1 + FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20460);
                }
            }
            // An empty list, or one that produces only whitespace, skips the cut. Otherwise five
            // characters are removed from the end, so the tail of the last appended piece is
            // dropped.
            if (!string.IsNullOrWhiteSpace(mdSql))
            {
                mdSql = mdSql.Substring(0, mdSql.Length - 5);
            }
            string select;
            {
                // The field name loses one fragment, and the table has one fragment replaced. With
                // an empty list, the third format slot receives an empty string.
                select = string.Format(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(20474), fldName.Replace(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(21608), ""), table.Replace(FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(21618), FrIjFp3GZxrgQNl1ds.XU3RWLyrqS(21634)), mdSql);
                return select;
            }
        }
    }
}
