/*
 * Defines the JSON request and response shapes for the web service endpoints: report and query
 * paging, creating, updating and deleting cases, to-do queries, Excel import, user info, and
 * account checks. Every response type derives from ResponeBase, which carries errcode, errmsg and
 * a hint. Record data nests as record, then named table (_dt), then rows (_data), then fields
 * (_fld). ResponeQryData declares its own smaller nested versions of these classes. Those replace
 * the outer ones inside it, so query results have a different JSON shape from report results.
 */
using EsWeb.WebService;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace EsWeb.Controllers
{
    #region 请求
    /// <summary>
    /// Paged report request: rtName names the report, cond filters it, and pageSize with pageNo
    /// choose the page.
    /// </summary>
    public class RequestReportData
    {
        public string rtName;
        public List<_cond> cond;
        public string outerFields;
        /// <summary>
        /// Left null unless the caller supplies an ordering.
        /// </summary>
        public string orderBy = null;
        public int pageSize;
        public int pageNo;
    }
    /// <summary>
    /// One filter on a field of a named table, with an operator string and up to two values.
    /// </summary>
    public class _cond
    {
        public string dtName;
        public string fldName;
        public string value;
        public string value1;
        public string op;
        public int filterData;
    }

    /// <summary>
    /// The records list starts empty, so a payload that omits it still gives a list rather than
    /// null.
    /// </summary>
    public class RequestNewCase
    {
        public string rtName;
        public List<_record> records = new List<_record>();
        public int fillerType;
        public string filler;
        public int wfOption;
        public string wftName;
    }

    /// <summary>
    /// Carries both an id list and filter conditions for choosing the cases to delete.
    /// </summary>
    public class RequestDeleteCase
    {
        public string rtName;
        public string rcIds;
        public List<_cond> cond;
    }

    public class RequestUpdateCase
    {
        public string rtName;
        public List<_record> records = new List<_record>();
    }

    public class RequestLoginName
    {
        public string loginName;
    }

    /// <summary>
    /// Inherits loginName. Its nested _cond is declared with new, so cond here uses name-based
    /// conditions, not the table and field pair of the outer _cond.
    /// </summary>
    public class RequestTodoQuery : RequestLoginName
    {
        public string outerFields;
        public string orderBy = null;
        public List<_cond> cond;
        public new class _cond
        {
            public string name;
            public string value;
            public string value1;
            public string op;
        }
    }

    /// <summary>
    /// Request for creating cases from an Excel file, with per-field attachment details in attrs.
    /// </summary>
    public class RequestNewCaseXl
    {
        public string rtName;
        public string file;
        public ExcelType type;
        public List<RequestNewCaseXlAttr> attrs;
    }
    public class RequestNewCaseXlAttr
    {
        public string dtName;
        public string fldName;
        public string fileName;
        public int rn;
        public string file;//取值地址
        public string picLinkNo;
    }
    #region obvetix
    public class RequestUserInfo
    {
        public string userLogin;
        public string userName;
        public string mobilePhone;
        public string email;
        /// <summary>
        /// Extra user attributes beyond the fixed fields, as a name to value map.
        /// </summary>
        public Dictionary<string, string> attrs;
    }
    #endregion

    public class RequestQryData
    {
        public string qryName;
        /// <summary>
        /// Conditions use the service's own query condition type, not _cond.
        /// </summary>
        public List<CESType_ESQryCond> cond;
        public string outerFields;
        public string orderBy;
        public int pageSize;
        public int pageNo;
    }
    #endregion
    #region Data返回
    public class ResponeBase
    {
        public int errcode;
        public string errmsg;
        public string hint;
        /// <summary>
        /// Used for deserialization; it leaves errcode 0 and errmsg and hint null.
        /// </summary>
        public ResponeBase()
        {

        }

        public ResponeBase(string errmsg)
        {
            // A response built from a message alone is an error with code 999.
            this.errcode = 999;
            this.errmsg = errmsg;
            this.hint = Pubfunc.GetHint();
        }
        public ResponeBase(int errcode, string errmsg)
        {
            this.errcode = errcode;
            this.errmsg = errmsg;
            this.hint = Pubfunc.GetHint();
        }
    }

    public class ResponeToken : ResponeBase
    {
        public string access_token;
        public int expires_in;
        public ResponeToken()
        {

        }
        public ResponeToken(int errcode, string errmsg, string access_token = "")
        {
            this.errcode = errcode;
            this.errmsg = errmsg;
            this.hint = Pubfunc.GetHint();
            this.access_token = access_token; 
            // The full constructor always reports a lifetime of 7200; the parameterless one leaves
            // it 0.
            this.expires_in = 7200;

        }
    }

    public class ResponeReportData : ResponeBase
    {
        public int pageNo;
        /// <summary>
        /// Starts at 0 so an empty result still reports a total.
        /// </summary>
        public int total = 0;
        public List<_record> records = new List<_record>();
        public ResponeReportData(int errcode, string errmsg)
        {
            this.errcode = errcode;
            this.errmsg = errmsg;
            this.hint = Pubfunc.GetHint();
        }
    }

    /// <summary>
    /// One record with its id and tables of rows; it is shared by report results and case create
    /// and update requests.
    /// </summary>
    public class _record
    {
        public string rcId;
        public List<_dt> dts = new List<_dt>();
    }

    public class _dt
    {
        public string dtName;
        public List<_data> datas = new List<_data>();
    }

    public class _data
    {
        public List<_fld> flds = new List<_fld>();
    }

    public class _fld
    {
        public string fldName;
        public string value;
        public int fldType;
        public string fileName;//只有附件类型才返回
        public string picLinkNo;
    }

    public class ResponeAny<T> : ResponeBase
    {
        public T data;
        /// <summary>
        /// Generic response whose payload sits in data; defaults to code 0 with an empty message.
        /// </summary>
        public ResponeAny(int errcode = 0, string errmsg = "")
            : base(errcode, errmsg)
        {

        }
    }


    public class ResponeSucc:ResponeBase
    {
        /// <summary>
        /// Standard success response with code 0 and message "ok".
        /// </summary>
        public ResponeSucc():base(0, "ok")
        {

        }
    }

    public class ResponeQryData : ResponeBase
    {
        public int pageNo;
        public int total=0;
        public List<_record> records = new List<_record>();
        public ResponeQryData(int errcode, string errmsg)
        {
            this.errcode = errcode;
            this.errmsg = errmsg;
            this.hint = Pubfunc.GetHint();
        }

        /// <summary>
        /// Unlike the outer _record, this one has no rcId, and its _fld below has no picLinkNo.
        /// </summary>
        public class _record
        {
            public List<_dt> dts = new List<_dt>();
        }

        public class _dt
        {
            public string dtName;
            public List<_data> datas = new List<_data>();
        }

        public class _data
        {
            public List<_fld> flds = new List<_fld>();
        }

        public class _fld
        {
            public string fldName;
            public string value;
            public int fldType;

            /// <summary>
            /// When fileName is null the key is left out of the JSON entirely, instead of being
            /// written as null.
            /// </summary>
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public string fileName;//只有附件类型才返回
        }
    }


    #region 帐号验证
    public class RequestAccountVerify
    {
        public string loginName;
        public string pw;
    }

    public class ResponeAccountVerify : ResponeBase
    {
        public int userId;
        /// <summary>
        /// Defaults to success with "ok"; userId carries the verified account's id.
        /// </summary>
        public ResponeAccountVerify(int errcode = 0, string errmsg = "ok")
            : base(errcode, errmsg)
        {

        }
    }
    #endregion

    #endregion
}
