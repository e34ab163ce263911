namespace MiviBex.BLL
{
    /// <summary>
    /// The SQL texts of 061's classes (over the application's tables); ~n is the
    /// n-th argument of CDAL, {Std_Cd} the standard that the caller puts in.
    /// </summary>
    public static class CSql_SERIA
    {
        /// <summary>The standards filed in the class whose id is given.</summary>
        public const string Std_get_sel_byparid = "select *, cast(StdId as varchar) as Std_ID, StdName as Std_Val from ES_FillStd where ClassId = ~1 order by StdId";

        /// <summary>The standards whose value field is the given field.</summary>
        public const string Std_get_sel_mapfld = "select *, cast(StdId as varchar) as Std_ID, StdName as Std_Val from ES_FillStd where VFldId = ~1 order by StdId";

        /// <summary>A standard's fields, each with its code.</summary>
        public const string StdFld_get_sel_bystd = "select s.*, s.FldId as Std_Fld_ID, cast(s.StdId as varchar) as Std_ID, f.FldName as Fld_Code from ES_StdFld s left join ES_DataField f on f.FldId = s.FldId where s.StdId = ~1 order by s.Num";

        /// <summary>A standard's dictionary: a row for each field of the standard, with the standard's name and the field's table.</summary>
        public const string StdFld_get_sel_fromstd = @"select distinct s.FldId as Std_Fld_ID, d.StdName as Std_Map_Name, f.FldName as Fld_Code, f.FldId as Field_ID,
    f.FldName as Dsc_En, f.RealName as Dsc_Cn, t.DtName as DTName
from ES_StdFld s join ES_FillStd d on d.StdId = s.StdId join ES_DataField f on f.FldId = s.FldId join ES_DataTable t on t.DtId = f.DtId
where s.StdId = '{Std_Cd}'";

        /// <summary>The template fields that sign with the given standard (ES_SignFld).</summary>
        public const string SignFld_get_sel_bystd = "select RtfId, StdId from ES_SignFld where StdId = ~1";

        /// <summary>The data field that a template field stands on.</summary>
        public const string Rtfs_get_sel_fld = "select FldId from ES_Rtfs where RtfId = ~1";
    }
}
