using System.Collections.Generic;

namespace MiviBex.DAL
{
    /// <summary>
    /// The mapped statements of the ETL tables (logic tables and their field pairs, geo matches),
    /// by id. A "_Get" statement ends in "where 1=1" so that the caller can append " and …"
    /// conditions on its columns; an "_Add" statement returns the new key.
    /// </summary>
    internal static class sqlMap
    {
        static readonly Dictionary<string, string> statements = new Dictionary<string, string>
        {
            { "ESETL_ES_BITableLogic_Add",
              "insert into ES_BITableLogic(TableId,SrcTableId,DesTableId) values (@TableId,@SrcTableId,@DesTableId); select @@IDENTITY" },
            // The logic part comes first; the field part starts at the column named Id (the split
            // column of DBWrapper.Query), and its LogicId is the logic's own.
            { "ESETL_ES_BITableLogic_Get",
              "select * from (select L.TableId,L.SrcTableId,ST.TableName SrcTableName,L.DesTableId,DT.TableName DesTableName," +
              " L.LogicId Id,L.LogicId,F.SrcTableFldId,SF.Rename SrcTableFldName,F.DesTableFldId,DF.Rename DesTableFldName" +
              " from ES_BITableLogic L left join ES_BITable ST on ST.TableId=L.SrcTableId left join ES_BITable DT on DT.TableId=L.DesTableId" +
              " left join ES_BITableLogicFld F on F.LogicId=L.LogicId left join ES_BITableField SF on SF.TableFldId=F.SrcTableFldId" +
              " left join ES_BITableField DF on DF.TableFldId=F.DesTableFldId) T where 1=1" },
            { "ESETL_ES_BITableLogicFld_Add",
              "insert into ES_BITableLogicFld(LogicId,SrcTableFldId,DesTableFldId) values (@LogicId,@SrcTableFldId,@DesTableFldId); select @@IDENTITY" },
            { "ESETL_ES_BITableLogicFld_Get",
              "select * from (select F.LogicId,F.SrcTableFldId,SF.Rename SrcTableFldName,F.DesTableFldId,DF.Rename DesTableFldName" +
              " from ES_BITableLogicFld F left join ES_BITableField SF on SF.TableFldId=F.SrcTableFldId" +
              " left join ES_BITableField DF on DF.TableFldId=F.DesTableFldId) T where 1=1" },
            { "ESETL_ES_BITableGeoMatch_Add",
              "insert into ES_BITableGeoMatch(TableFldId,UserGeoName,GeoId) values (@TableFldId,@UserGeoName,@GeoId); select @TableFldId" },
            { "ESETL_ES_BITableGeoMatch_Get",
              "select * from (select M.TableFldId,M.UserGeoName,M.GeoId,G.GeoName,G.ParentGeoId,P.GeoName ParentGeoName" +
              " from ES_BITableGeoMatch M left join ES_BIGeo G on G.GeoId=M.GeoId left join ES_BIGeo P on P.GeoId=G.ParentGeoId) T where 1=1" },
        };

        public static string GetSQL(string id)
        {
            return statements[id];
        }
    }
}
