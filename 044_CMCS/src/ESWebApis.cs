/*
 * Finds a field's id within one API of this collection by table and field name, searching the
 * request tables first, then the request headers, query parameters and path parameters. The first
 * match wins and also writes the field's base type back through the ref argument.
 */
using CDCsParser;
using CESDBControl;
using CESDBPath;
using CESRemote;
using CESRemote.KFLog;
using CESRightMgmt;
using CESSecurity;
using Interop.CoESDBWrapperLib;
using Newtonsoft.Json;
using RuleControl;
using SevenZip.Compression.LZMA;
using SpireHelper;
using System.Security.Cryptography;
public class ESWebApis : BOList<ESWebApi>
{
	internal int FindFieldId(int apiId, string tabName, string fldName, ref CESEnum_BaseType baseType)
	{
		foreach (ESWebApi api in this)
		{
			// APIs with another id are skipped, but the loop continues past a matching API, so
			// later entries with the same id are searched too.
			if (api.Id != apiId)
			{
				continue;
			}
			foreach (ESWebApiTab tab in api.RequestTabs)
			{
				if (tab.TabName == tabName)
				{
					foreach (ESWebApiFld fld in tab.Flds)
					{
						if (fld.FldName == fldName)
						{
							baseType = fld.BaseType;
							return fld.ApiFId;
						}
					}
				}
			}
			// Headers, query and path parameters are single optional tables, searched only after
			// no request table matched; a same-named field in a request table takes precedence.
			if (api.RequestHeaders != null && api.RequestHeaders.TabName == tabName)
			{
				foreach (ESWebApiFld fld in api.RequestHeaders.Flds)
				{
					if (fld.FldName == fldName)
					{
						baseType = fld.BaseType;
						return fld.ApiFId;
					}
				}
			}
			if (api.RequestQueryParams != null && api.RequestQueryParams.TabName == tabName)
			{
				foreach (ESWebApiFld fld in api.RequestQueryParams.Flds)
				{
					if (fld.FldName == fldName)
					{
						baseType = fld.BaseType;
						return fld.ApiFId;
					}
				}
			}
			if (api.PathParams != null && api.PathParams.TabName == tabName)
			{
				foreach (ESWebApiFld fld in api.PathParams.Flds)
				{
					if (fld.FldName == fldName)
					{
						baseType = fld.BaseType;
						return fld.ApiFId;
					}
				}
			}
		}
		// Nothing matched, so baseType is left as the caller passed it.
		return 0;
	}
}
