
/*
 * Holds a list of ESWebApi definitions and resolves a request field, given by API id, table name
 * and field name, to its field id and base type. The lookup walks each matching API's request
 * sections in a fixed order, so the first section that holds both the table and the field decides
 * the result.
 */
namespace ESCore
{
    /// <summary>
    /// <para>ESWebApis</para>
    /// </summary>
    public class ESWebApis : BOList<ESWebApi>
    {
        /// <summary>
        /// 根据API_ID、表格TABNAME、字段NAME从 Items（IESWebApi）中取到该字段的数据类型 ESCORE_WEBAPIFLD.FLDTYPE
        /// </summary>
        /// <param name="pApiId">ESCORE_WEBAPI.ID</param>
        /// <param name="pTabName">ESCORE_WEBAPI的Request里面的ESCORE_WEBAPITAB的TABNAME</param>
        /// <param name="pFldName">ESCORE_WEBAPITAB.FLDS的ESCORE_WEBAPIFLD.FLDNAME</param>
        /// <param name="pType">[返回]字段的BaseType，ESCORE_WEBAPIFLD.FLDTYPE</param>
        internal int GetApiFId(int pApiId, string pTabName, string pFldName, ref CESEnum_BaseType pType)
        {
            // Scans every API rather than stopping at the first id match, so if several entries
            // share pApiId, a later one is still searched when an earlier one lacks the field.
            foreach (var api in this)
            {
                if (api.Id == pApiId)
                {
                    // Request tables are checked before headers, query parameters and path
                    // parameters; when the same table and field name exist in more than one
                    // section, the request table's field wins.
                    foreach (var tab in api.RequestTabs)
                    {
                        if (tab.TabName == pTabName)
                        {
                            foreach (var fld in tab.Flds)
                            {
                                if (fld.FldName == pFldName)
                                {
                                    pType = fld.BaseType;
                                    return fld.ApiFId;
                                }
                            }
                        }
                    }

                    // Headers, query parameters and path parameters are each a single optional
                    // table, hence the null checks before comparing TabName.
                    if (api.RequestHeaders != null && api.RequestHeaders.TabName == pTabName)
                    {
                        foreach (var fld in api.RequestHeaders.Flds)
                        {
                            if (fld.FldName == pFldName)
                            {
                                pType = fld.BaseType;
                                return fld.ApiFId;
                            }
                        }
                    }

                    if (api.RequestQueryParams != null && api.RequestQueryParams.TabName == pTabName)
                    {
                        foreach (var fld in api.RequestQueryParams.Flds)
                        {
                            if (fld.FldName == pFldName)
                            {
                                pType = fld.BaseType;
                                return fld.ApiFId;
                            }
                        }
                    }


                    if (api.PathParams != null && api.PathParams.TabName == pTabName)
                    {
                        foreach (var fld in api.PathParams.Flds)
                        {
                            if (fld.FldName == pFldName)
                            {
                                pType = fld.BaseType;
                                return fld.ApiFId;
                            }
                        }
                    }
                }
            }

            // Zero means not found; pType then keeps whatever value the caller passed in.
            return 0;
        }

    }
}
