/*
 * Reads rows of the ES_Rtfs table through DBWrapper, either by building an equality filter from
 * the set properties of an ES_RtfsModel or by joining ES_RtTps on RttId to select by ObjId. Get
 * and GetList share the same filter-building sequence. Each starts from WHERE 1=1 and appends one
 * AND clause per property that is positive (numbers) or not null/whitespace (strings). It then
 * passes the SQL text and the model itself to DBWrapper as the parameter object. No state is
 * shared, since each call builds its own StringBuilder. Failures are logged through LogHelper and
 * the methods return null or an empty list instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using MiviBex.Model;
using MiviBex.Common;
using Newtonsoft.Json;

namespace MiviBex.DAL
{
    /// <summary>
    ///     ES_Rtfs数据操作类
    /// </summary>
    public class ES_RtfsDAL
    {
        /// <summary>
        /// 根据条件获取相应的 ES_RtfsModel 数据
        /// </summary>
        /// <param name="model">请求条件（相等）</param>
        /// <param name="dbName">数据库名</param>
        /// <returns>返回一条对象数据</returns>
        public static ES_RtfsModel Get(ES_RtfsModel model, string dbName)
        {
            //查询SQL
            StringBuilder strSql = new StringBuilder(@"SELECT * FROM ES_Rtfs WHERE 1=1");
            // A null model skips every clause, so the query stays WHERE 1=1 and matches every row
            // of ES_Rtfs; the null model is still passed on to DBWrapper as the parameter object.
            if (model != null)
            {
                // Numeric properties act as filters only when greater than zero, so zero or a
                // negative value means this column is ignored; there is no way to ask for rows
                // whose RtfId, or any other numeric column here, equals 0.
                if (model.RtfId > 0)
                {
                    // The placeholder name matches the property name on the model that is passed
                    // as the parameter object below; keep the two in step when renaming a property
                    // or a column.
                    strSql.Append(" AND RtfId=@RtfId");
                }
                // String properties act as filters only when they hold a non-whitespace character,
                // so null, empty and all-space values are ignored and cannot be searched for.
                // Example: RtfId=5, RtId="abc" and everything else unset gives SELECT * FROM
                // ES_Rtfs WHERE 1=1 AND RtfId=@RtfId AND RtId=@RtId.
                if (!string.IsNullOrWhiteSpace(model.RtId))
                {
                    strSql.Append(" AND RtId=@RtId");
                }
                // SheetId, StdId and OccurNo follow the same positive-only rule; all clauses are
                // joined with AND, so every set property narrows the match further.
                if (model.SheetId > 0)
                {
                    strSql.Append(" AND SheetId=@SheetId");
                }
                if (model.StdId > 0)
                {
                    strSql.Append(" AND StdId=@StdId");
                }
                if (model.OccurNo > 0)
                {
                    strSql.Append(" AND OccurNo=@OccurNo");
                }
                if (model.FldId > 0)
                {
                    strSql.Append(" AND FldId=@FldId");
                }
                if (model.RttId > 0)
                {
                    strSql.Append(" AND RttId=@RttId");
                }
                if (model.RtfNo > 0)
                {
                    strSql.Append(" AND RtfNo=@RtfNo");
                }
                // DataRng is compared as a whole string with '='; no range parsing or partial
                // match happens here.
                if (!string.IsNullOrWhiteSpace(model.DataRng))
                {
                    strSql.Append(" AND DataRng=@DataRng");
                }
                // Rf, Rt, Cf and Ct are each matched with plain equality like every other column;
                // they are not used as bounds of a range in this query.
                if (model.Rf > 0)
                {
                    strSql.Append(" AND Rf=@Rf");
                }
                if (model.Rt > 0)
                {
                    strSql.Append(" AND Rt=@Rt");
                }
                if (model.Cf > 0)
                {
                    strSql.Append(" AND Cf=@Cf");
                }
                if (model.Ct > 0)
                {
                    strSql.Append(" AND Ct=@Ct");
                }
                // Flag-like columns such as IsIndex, NotNull, IfHidden, NoClear and Locked use the
                // same greater-than-zero test, so a caller can select rows where a flag holds a
                // positive value but never rows where it is 0.
                if (model.IsIndex > 0)
                {
                    strSql.Append(" AND IsIndex=@IsIndex");
                }
                // FullName, like every string filter, uses exact equality; whether case is ignored
                // depends on the database collation, not on this code.
                if (!string.IsNullOrWhiteSpace(model.FullName))
                {
                    strSql.Append(" AND FullName=@FullName");
                }
                if (model.NotNull > 0)
                {
                    strSql.Append(" AND NotNull=@NotNull");
                }
                if (model.IfHidden > 0)
                {
                    strSql.Append(" AND IfHidden=@IfHidden");
                }
                if (model.NoClear > 0)
                {
                    strSql.Append(" AND NoClear=@NoClear");
                }
                if (model.Locked > 0)
                {
                    strSql.Append(" AND Locked=@Locked");
                }
                if (!string.IsNullOrWhiteSpace(model.FldAlias))
                {
                    strSql.Append(" AND FldAlias=@FldAlias");
                }
                if (!string.IsNullOrWhiteSpace(model.FldPrompt))
                {
                    strSql.Append(" AND FldPrompt=@FldPrompt");
                }
                if (model.HeadMark > 0)
                {
                    strSql.Append(" AND HeadMark=@HeadMark");
                }
                // OrdNo, OrdType, GrpNo and GrpOrdType only filter rows; the query has no ORDER
                // BY, so row order is whatever the database returns.
                if (model.OrdNo > 0)
                {
                    strSql.Append(" AND OrdNo=@OrdNo");
                }
                if (model.OrdType > 0)
                {
                    strSql.Append(" AND OrdType=@OrdType");
                }
                if (model.GrpNo > 0)
                {
                    strSql.Append(" AND GrpNo=@GrpNo");
                }
                if (model.GrpOrdType > 0)
                {
                    strSql.Append(" AND GrpOrdType=@GrpOrdType");
                }
                if (model.LinkType > 0)
                {
                    strSql.Append(" AND LinkType=@LinkType");
                }
                if (model.LinkRtFld > 0)
                {
                    strSql.Append(" AND LinkRtFld=@LinkRtFld");
                }
                // TreeFilter, TreeFilterSpec and ListGrpSpec are matched as complete stored text,
                // so the caller must supply the exact value held in the row.
                if (!string.IsNullOrWhiteSpace(model.TreeFilter))
                {
                    strSql.Append(" AND TreeFilter=@TreeFilter");
                }
                if (!string.IsNullOrWhiteSpace(model.TreeFilterSpec))
                {
                    strSql.Append(" AND TreeFilterSpec=@TreeFilterSpec");
                }
                if (!string.IsNullOrWhiteSpace(model.ListGrpSpec))
                {
                    strSql.Append(" AND ListGrpSpec=@ListGrpSpec");
                }
                if (model.TreeSeparateFill > 0)
                {
                    strSql.Append(" AND TreeSeparateFill=@TreeSeparateFill");
                }
                if (model.StdLstIsMultiSel > 0)
                {
                    strSql.Append(" AND StdLstIsMultiSel=@StdLstIsMultiSel");
                }
                if (!string.IsNullOrWhiteSpace(model.ListFill))
                {
                    strSql.Append(" AND ListFill=@ListFill");
                }
                if (model.Overprint > 0)
                {
                    strSql.Append(" AND Overprint=@Overprint");
                }
                if (model.NotPrint > 0)
                {
                    strSql.Append(" AND NotPrint=@NotPrint");
                }
                if (model.IsFindFld > 0)
                {
                    strSql.Append(" AND IsFindFld=@IsFindFld");
                }
                if (model.LogUpd > 0)
                {
                    strSql.Append(" AND LogUpd=@LogUpd");
                }
                if (model.IsMerge > 0)
                {
                    strSql.Append(" AND IsMerge=@IsMerge");
                }
                if (model.MergeDependFld > 0)
                {
                    strSql.Append(" AND MergeDependFld=@MergeDependFld");
                }
                // The InExpr* columns, like the rest, only add a clause for positive values.
                if (model.InExprWfLink > 0)
                {
                    strSql.Append(" AND InExprWfLink=@InExprWfLink");
                }
                if (model.InExprTmpLock > 0)
                {
                    strSql.Append(" AND InExprTmpLock=@InExprTmpLock");
                }
                if (model.InExprTmpNotice > 0)
                {
                    strSql.Append(" AND InExprTmpNotice=@InExprTmpNotice");
                }
                if (model.StdValRefresh > 0)
                {
                    strSql.Append(" AND StdValRefresh=@StdValRefresh");
                }
                if (model.FldSpecial > 0)
                {
                    strSql.Append(" AND FldSpecial=@FldSpecial");
                }
                if (model.StdType > 0)
                {
                    strSql.Append(" AND StdType=@StdType");
                }
                // The fingerprint-related columns, from InputFingerPrint through
                // FldMeanForFpMatch, mix numeric and string filters; each uses the test for its
                // type: positive for numbers and non-whitespace for strings.
                if (model.InputFingerPrint > 0)
                {
                    strSql.Append(" AND InputFingerPrint=@InputFingerPrint");
                }
                if (model.RtnTypeOnFpMatched > 0)
                {
                    strSql.Append(" AND RtnTypeOnFpMatched=@RtnTypeOnFpMatched");
                }
                if (!string.IsNullOrWhiteSpace(model.RtnOnFpMatched))
                {
                    strSql.Append(" AND RtnOnFpMatched=@RtnOnFpMatched");
                }
                if (!string.IsNullOrWhiteSpace(model.RtnOnFpMatchFail))
                {
                    strSql.Append(" AND RtnOnFpMatchFail=@RtnOnFpMatchFail");
                }
                if (model.ScopeOfFpMatch > 0)
                {
                    strSql.Append(" AND ScopeOfFpMatch=@ScopeOfFpMatch");
                }
                if (model.RtfIdForFpMatch > 0)
                {
                    strSql.Append(" AND RtfIdForFpMatch=@RtfIdForFpMatch");
                }
                if (model.FldMeanForFpMatch > 0)
                {
                    strSql.Append(" AND FldMeanForFpMatch=@FldMeanForFpMatch");
                }
                if (!string.IsNullOrWhiteSpace(model.LinkOpSpec))
                {
                    strSql.Append(" AND LinkOpSpec=@LinkOpSpec");
                }
                // FpTmpSource, FpTmpDtId and FpTmpFldId each add their own clause; none depends on
                // another being set.
                if (model.FpTmpSource > 0)
                {
                    strSql.Append(" AND FpTmpSource=@FpTmpSource");
                }
                if (model.FpTmpDtId > 0)
                {
                    strSql.Append(" AND FpTmpDtId=@FpTmpDtId");
                }
                if (model.FpTmpFldId > 0)
                {
                    strSql.Append(" AND FpTmpFldId=@FpTmpFldId");
                }
                if (model.ShowFldId > 0)
                {
                    strSql.Append(" AND ShowFldId=@ShowFldId");
                }
                // DataFormat is the last optional clause; a new column filter needs a block here
                // and a matching block in GetList, so both methods keep accepting the same
                // conditions.
                if (!string.IsNullOrWhiteSpace(model.DataFormat))
                {
                    strSql.Append(" AND DataFormat=@DataFormat");
                }
            }
            // Only the database call sits inside try; building the SQL cannot fail on a null model
            // because every property read is guarded by the null check above.
            try
            {
                // GetModel receives the finished SQL and the model as the parameter object; which
                // row comes back when several match, and what comes back when none match, are left
                // to DBWrapper.
                return DBWrapper.GetModel<ES_RtfsModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The log message carries RtfId (0 when the model is null) and the whole request
                // serialized as JSON, so the filter values of the failing lookup can be read from
                // the log.
                LogHelper.Error("查询单个ES_Rtfs信息报错，RtfId="+ (model == null ? 0 : model?.RtfId) + ",Request=" + JsonConvert.SerializeObject(model), ex);
            }
            // Reached only after a logged exception, so null here signals a failed query; callers
            // must check for null before use.
            return null;
        }

        /// <summary>
        /// 根据条件获取相应的 ES_RtfsModel 数据
        /// </summary>
        /// <param name="model">请求条件（相等）</param>
        /// <param name="dbName">数据库名</param>
        /// <returns>返回ES_RtfsModel集合</returns>
        public static List<ES_RtfsModel> GetList(ES_RtfsModel model, string dbName)
        {
            //查询SQL
            StringBuilder strSql = new StringBuilder(@"SELECT * FROM ES_Rtfs WHERE 1=1");
            // GetList repeats Get's filter sequence clause for clause; with a null model it
            // returns every row of ES_Rtfs.
            if (model != null)
            {
                // Same positive-only rule as in Get: a caller who sets nothing but RtfId=0 gets no
                // RtfId clause and therefore the whole table.
                if (model.RtfId > 0)
                {
                    strSql.Append(" AND RtfId=@RtfId");
                }
                if (!string.IsNullOrWhiteSpace(model.RtId))
                {
                    strSql.Append(" AND RtId=@RtId");
                }
                if (model.SheetId > 0)
                {
                    strSql.Append(" AND SheetId=@SheetId");
                }
                if (model.StdId > 0)
                {
                    strSql.Append(" AND StdId=@StdId");
                }
                if (model.OccurNo > 0)
                {
                    strSql.Append(" AND OccurNo=@OccurNo");
                }
                if (model.FldId > 0)
                {
                    strSql.Append(" AND FldId=@FldId");
                }
                if (model.RttId > 0)
                {
                    strSql.Append(" AND RttId=@RttId");
                }
                if (model.RtfNo > 0)
                {
                    strSql.Append(" AND RtfNo=@RtfNo");
                }
                // DataRng again uses whole-string equality, matching Get's behaviour for the same
                // model.
                if (!string.IsNullOrWhiteSpace(model.DataRng))
                {
                    strSql.Append(" AND DataRng=@DataRng");
                }
                if (model.Rf > 0)
                {
                    strSql.Append(" AND Rf=@Rf");
                }
                if (model.Rt > 0)
                {
                    strSql.Append(" AND Rt=@Rt");
                }
                if (model.Cf > 0)
                {
                    strSql.Append(" AND Cf=@Cf");
                }
                if (model.Ct > 0)
                {
                    strSql.Append(" AND Ct=@Ct");
                }
                if (model.IsIndex > 0)
                {
                    strSql.Append(" AND IsIndex=@IsIndex");
                }
                if (!string.IsNullOrWhiteSpace(model.FullName))
                {
                    strSql.Append(" AND FullName=@FullName");
                }
                if (model.NotNull > 0)
                {
                    strSql.Append(" AND NotNull=@NotNull");
                }
                if (model.IfHidden > 0)
                {
                    strSql.Append(" AND IfHidden=@IfHidden");
                }
                if (model.NoClear > 0)
                {
                    strSql.Append(" AND NoClear=@NoClear");
                }
                if (model.Locked > 0)
                {
                    strSql.Append(" AND Locked=@Locked");
                }
                if (!string.IsNullOrWhiteSpace(model.FldAlias))
                {
                    strSql.Append(" AND FldAlias=@FldAlias");
                }
                // FldAlias and FldPrompt are separate exact-match filters; setting both requires a
                // row to match both.
                if (!string.IsNullOrWhiteSpace(model.FldPrompt))
                {
                    strSql.Append(" AND FldPrompt=@FldPrompt");
                }
                if (model.HeadMark > 0)
                {
                    strSql.Append(" AND HeadMark=@HeadMark");
                }
                if (model.OrdNo > 0)
                {
                    strSql.Append(" AND OrdNo=@OrdNo");
                }
                if (model.OrdType > 0)
                {
                    strSql.Append(" AND OrdType=@OrdType");
                }
                if (model.GrpNo > 0)
                {
                    strSql.Append(" AND GrpNo=@GrpNo");
                }
                if (model.GrpOrdType > 0)
                {
                    strSql.Append(" AND GrpOrdType=@GrpOrdType");
                }
                if (model.LinkType > 0)
                {
                    strSql.Append(" AND LinkType=@LinkType");
                }
                if (model.LinkRtFld > 0)
                {
                    strSql.Append(" AND LinkRtFld=@LinkRtFld");
                }
                // Blank tree and list texts add no clause, so rows cannot be filtered for an empty
                // TreeFilter value.
                if (!string.IsNullOrWhiteSpace(model.TreeFilter))
                {
                    strSql.Append(" AND TreeFilter=@TreeFilter");
                }
                if (!string.IsNullOrWhiteSpace(model.TreeFilterSpec))
                {
                    strSql.Append(" AND TreeFilterSpec=@TreeFilterSpec");
                }
                if (!string.IsNullOrWhiteSpace(model.ListGrpSpec))
                {
                    strSql.Append(" AND ListGrpSpec=@ListGrpSpec");
                }
                if (model.TreeSeparateFill > 0)
                {
                    strSql.Append(" AND TreeSeparateFill=@TreeSeparateFill");
                }
                if (model.StdLstIsMultiSel > 0)
                {
                    strSql.Append(" AND StdLstIsMultiSel=@StdLstIsMultiSel");
                }
                if (!string.IsNullOrWhiteSpace(model.ListFill))
                {
                    strSql.Append(" AND ListFill=@ListFill");
                }
                if (model.Overprint > 0)
                {
                    strSql.Append(" AND Overprint=@Overprint");
                }
                if (model.NotPrint > 0)
                {
                    strSql.Append(" AND NotPrint=@NotPrint");
                }
                if (model.IsFindFld > 0)
                {
                    strSql.Append(" AND IsFindFld=@IsFindFld");
                }
                if (model.LogUpd > 0)
                {
                    strSql.Append(" AND LogUpd=@LogUpd");
                }
                // IsMerge and MergeDependFld are independent clauses; setting MergeDependFld does
                // not require IsMerge to be set as well.
                if (model.IsMerge > 0)
                {
                    strSql.Append(" AND IsMerge=@IsMerge");
                }
                if (model.MergeDependFld > 0)
                {
                    strSql.Append(" AND MergeDependFld=@MergeDependFld");
                }
                if (model.InExprWfLink > 0)
                {
                    strSql.Append(" AND InExprWfLink=@InExprWfLink");
                }
                if (model.InExprTmpLock > 0)
                {
                    strSql.Append(" AND InExprTmpLock=@InExprTmpLock");
                }
                if (model.InExprTmpNotice > 0)
                {
                    strSql.Append(" AND InExprTmpNotice=@InExprTmpNotice");
                }
                if (model.StdValRefresh > 0)
                {
                    strSql.Append(" AND StdValRefresh=@StdValRefresh");
                }
                if (model.FldSpecial > 0)
                {
                    strSql.Append(" AND FldSpecial=@FldSpecial");
                }
                if (model.StdType > 0)
                {
                    strSql.Append(" AND StdType=@StdType");
                }
                if (model.InputFingerPrint > 0)
                {
                    strSql.Append(" AND InputFingerPrint=@InputFingerPrint");
                }
                if (model.RtnTypeOnFpMatched > 0)
                {
                    strSql.Append(" AND RtnTypeOnFpMatched=@RtnTypeOnFpMatched");
                }
                // RtnOnFpMatched and RtnOnFpMatchFail are string filters, so only non-blank values
                // add a clause; RtnTypeOnFpMatched, just above, is numeric and uses the positive
                // test.
                if (!string.IsNullOrWhiteSpace(model.RtnOnFpMatched))
                {
                    strSql.Append(" AND RtnOnFpMatched=@RtnOnFpMatched");
                }
                if (!string.IsNullOrWhiteSpace(model.RtnOnFpMatchFail))
                {
                    strSql.Append(" AND RtnOnFpMatchFail=@RtnOnFpMatchFail");
                }
                if (model.ScopeOfFpMatch > 0)
                {
                    strSql.Append(" AND ScopeOfFpMatch=@ScopeOfFpMatch");
                }
                if (model.RtfIdForFpMatch > 0)
                {
                    strSql.Append(" AND RtfIdForFpMatch=@RtfIdForFpMatch");
                }
                if (model.FldMeanForFpMatch > 0)
                {
                    strSql.Append(" AND FldMeanForFpMatch=@FldMeanForFpMatch");
                }
                if (!string.IsNullOrWhiteSpace(model.LinkOpSpec))
                {
                    strSql.Append(" AND LinkOpSpec=@LinkOpSpec");
                }
                if (model.FpTmpSource > 0)
                {
                    strSql.Append(" AND FpTmpSource=@FpTmpSource");
                }
                if (model.FpTmpDtId > 0)
                {
                    strSql.Append(" AND FpTmpDtId=@FpTmpDtId");
                }
                if (model.FpTmpFldId > 0)
                {
                    strSql.Append(" AND FpTmpFldId=@FpTmpFldId");
                }
                if (model.ShowFldId > 0)
                {
                    strSql.Append(" AND ShowFldId=@ShowFldId");
                }
                // This is the last optional clause of GetList; it must stay aligned with the list
                // in Get, or the same model would filter differently in the two methods.
                if (!string.IsNullOrWhiteSpace(model.DataFormat))
                {
                    strSql.Append(" AND DataFormat=@DataFormat");
                }
            }
            try
            {
                // GetList uses the same SQL text and parameter object as Get but asks DBWrapper
                // for all matching rows.
                return DBWrapper.GetList<ES_RtfsModel>(strSql.ToString(), dbName, model);
            }
            catch (Exception ex)
            {
                // The log text differs from Get's, so the log shows whether a single-row query or
                // a list query failed.
                LogHelper.Error("查询ES_Rtfs列表报错，RtfId=" + (model == null ? 0 : model?.RtfId) + ",Request=" + JsonConvert.SerializeObject(model), ex);
            }
            // On failure the caller gets null, not an empty list, unlike GetListByObjId below;
            // code calling both must handle each case.
            return null;
        }

        /// <summary>
        /// 根据条件获取相应的 ES_RtfsModel 数据
        /// </summary>
        /// <param name="objId">对象Id值</param>
        /// <param name="dbName">数据库名</param>
        /// <returns>返回ES_RtfsModel集合</returns>
        public static List<ES_RtfsModel> GetListByObjId(int objId, string dbName)
        {
            //查询SQL
            StringBuilder strSql = new StringBuilder(@"SELECT a.* FROM ES_Rtfs a INNER JOIN ES_RtTps b ON b.RttId=a.RttId WHERE b.ObjId=@ObjId");
            
            // The inner join keeps only ES_Rtfs rows whose RttId has an ES_RtTps row with the
            // given ObjId. An ES_Rtfs row with no such ES_RtTps row is left out. If several
            // ES_RtTps rows share that RttId and ObjId, the ES_Rtfs row appears once per such row.
            try
            {
                // ObjId is bound through an anonymous object whose property name matches @ObjId;
                // unlike the other methods, there is no positive check, so an objId of 0 or below
                // is sent as it is.
                return DBWrapper.GetList<ES_RtfsModel>(strSql.ToString(), dbName, new { ObjId = objId });
            }
            catch (Exception ex)
            {
                // Only objId is logged, since it is the sole input to this query.
                LogHelper.Error("根据ObjId查询ES_Rtfs列表报错，ObjId=" + objId, ex);
            }
            // Returns an empty list, not null, after an error, so callers can iterate without a
            // null check but cannot tell a failure from an ObjId that has no rows.
            return new List<ES_RtfsModel>();
        }
    }
}
