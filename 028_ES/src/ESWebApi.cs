/*
 * Holds the design of one web API call: its url, HTTP method, sample request and response JSON,
 * and the tabs and fields derived from that JSON, plus separate tabs for headers, query parameters
 * and path parameters. At design time, JsonValueTraverse (from JSON text) and RefreshJson (from a
 * path list) both rebuild the tabs through BuildTabs. BuildTabs groups leaf paths into one tab per
 * array and carries over ids, names and settings from the previous tabs. At run time,
 * GreateRequestData reads a DataSet whose tables are named after the tabs and produces the
 * headers, query string and body that Call takes; it also rewrites ApiUrl, which Call then sends
 * to. RefreshByDB_ copies current values into the _0 snapshot members, and IsDataChanged and the
 * rest compare against them; ToXmlNode writes the design as XML, and GetParentRela builds the
 * parent-child join text.
 */
using System;
using System.Collections.Generic;
using System.Data;

public class ESWebApi : BOItem
{
    /// <summary>
    /// 请求的数据结构
    /// </summary>
    public string RequestData;
    /// <summary>
    /// 未修改时请求的数据结构
    /// </summary>
    public string RequestData_0;
    /// <summary>
    /// 响应的数据结构
    /// </summary>
    public string ResponseData;
    /// <summary>
    /// 未修改时响应的数据结构
    /// </summary>
    public string ResponseData_0;
    /// <summary>
    /// 请求url
    /// </summary>
    public string ApiUrl;
    /// <summary>
    /// apiUrlBase keeps the url as it was before path parameter values were put in, and apiUrlBuilt
    /// keeps the url GreateRequestData last produced. Comparing ApiUrl with apiUrlBuilt tells
    /// whether ApiUrl was edited since that build.
    /// </summary>
    private string apiUrlBase;
    private string apiUrlBuilt;
    /// <summary>
    /// Tabs built from the request and response JSON by BuildTabs. The header, query and path
    /// parameter tabs are kept in their own fields below and are handled separately by every method
    /// here.
    /// </summary>
    public ESWebApiTabs RequestTabs = new ESWebApiTabs();
    public ESWebApiTabs ResponseTabs = new ESWebApiTabs();
    /// <summary>
    /// 请求头标
    /// </summary>
    public ESWebApiTab RequestHeaders;
    /// <summary>
    /// 请求参数
    /// </summary>
    public ESWebApiTab RequestQueryParams;
    /// <summary>
    /// 请求路径上的参数
    /// </summary>
    public ESWebApiTab PathParams;
    /// <summary>
    /// HTTP method text, passed as is to ESHttpHelper.Call and written to XML; it starts as an
    /// empty string.
    /// </summary>
    public string Method = "";
    /// <summary>
    /// 当前设计是否作数据源
    /// </summary>
    public bool IsDataSource;
    /// <summary>
    /// 未修改时当前设计是否作数据源
    /// </summary>
    public bool IsDataSource_0;
    private int id;
    /// <summary>
    /// Id, Name and the other members with a _0 twin form pairs: the _0 member holds the value as
    /// RefreshByDB_ last copied it, so comparing a pair shows an edit made since then. Id and Id_0
    /// can only be set from within the assembly.
    /// </summary>
    public int Id
    {
        get
        {
            return id;
        }
        internal set
        {
            id = value;
        }
    }
    private int id0;
    public int Id_0
    {
        get
        {
            return id0;
        }
        internal set
        {
            id0 = value;
        }
    }
    private string name;
    public string Name
    {
        get
        {
            return name;
        }
        set
        {
            name = value;
        }
    }
    private string name0;
    public string Name_0
    {
        get
        {
            return name0;
        }
        internal set
        {
            name0 = value;
        }
    }
    private int classId;
    public int ClassId
    {
        get
        {
            return classId;
        }
        set
        {
            classId = value;
        }
    }
    private string itemPath;
    public string Path
    {
        get
        {
            return itemPath;
        }
        internal set
        {
            itemPath = value;
        }
    }
    /// <summary>
    /// web接口分类名字
    /// </summary>
    private string className;
    public string ClassName
    {
        get
        {
            return className;
        }
        set
        {
            className = value;
        }
    }
    private string classFullName;
    /// <summary>
    /// web接口分类完整名字
    /// </summary>
    public string ClassFullName
    {
        get
        {
            return classFullName;
        }
        set
        {
            classFullName = value;
        }
    }
    private bool otherCanDesign;
    /// <summary>
    /// 其他人是否可以修改
    /// </summary>
    public bool OtherCanDesign
    {
        get
        {
            return otherCanDesign;
        }
        set
        {
            otherCanDesign = value;
        }
    }
    /// <summary>
    /// 保存之前形成当前对象的快照
    /// </summary>
    internal override void RefreshByDB_()
    {
        // Marks the item as stored. It then copies each current id and name into its _0 snapshot:
        // for the api itself, for every request tab and its fields, for the three special tabs
        // when present, and for every response tab and its fields. RequestData and ResponseData
        // are copied too, which is what IsDataChanged compares against.
        ExistsInDB = true;
        Id_0 = Id;
        Name_0 = Name;
        RequestData_0 = RequestData;
        ResponseData_0 = ResponseData;
        foreach (ESWebApiTab t in this.RequestTabs)
        {
            t.ApiTId_0 = t.ApiTId;
            t.TabName_0 = t.TabName;
            foreach (ESWebApiFld fld in t.Flds)
            {
                fld.ApiFId_0 = fld.ApiFId;
                fld.FldName_0 = fld.FldName;
            }
        }
        // The header, query and path tabs may be null, so each is checked before it is
        // snapshotted.
        if (this.RequestHeaders != null)
        {
            this.RequestHeaders.ApiTId_0 = this.RequestHeaders.ApiTId;
            this.RequestHeaders.TabName_0 = this.RequestHeaders.TabName;
            foreach (ESWebApiFld fld in this.RequestHeaders.Flds)
            {
                fld.ApiFId_0 = fld.ApiFId;
                fld.FldName_0 = fld.FldName;
            }
        }
        if (this.RequestQueryParams != null)
        {
            this.RequestQueryParams.ApiTId_0 = this.RequestQueryParams.ApiTId;
            this.RequestQueryParams.TabName_0 = this.RequestQueryParams.TabName;
            foreach (ESWebApiFld fld in this.RequestQueryParams.Flds)
            {
                fld.ApiFId_0 = fld.ApiFId;
                fld.FldName_0 = fld.FldName;
            }
        }
        if (this.PathParams != null)
        {
            this.PathParams.ApiTId_0 = this.PathParams.ApiTId;
            this.PathParams.TabName_0 = this.PathParams.TabName;
            foreach (ESWebApiFld fld in this.PathParams.Flds)
            {
                fld.ApiFId_0 = fld.ApiFId;
                fld.FldName_0 = fld.FldName;
            }
        }
        foreach (ESWebApiTab t in this.ResponseTabs)
        {
            t.ApiTId_0 = t.ApiTId;
            t.TabName_0 = t.TabName;
            foreach (ESWebApiFld fld in t.Flds)
            {
                fld.ApiFId_0 = fld.ApiFId;
                fld.FldName_0 = fld.FldName;
            }
        }
    }
    /// <summary>
    /// Finds a request-side field by ApiFId. It searches the body tabs first, then the headers,
    /// query parameters and path parameters. The first match wins if ids repeat, and null comes
    /// back when nothing matches. Response tabs are not searched.
    /// </summary>
    internal ESWebApiFld FindRequestFld(int apiFId)
    {
        foreach (ESWebApiTab t in this.RequestTabs)
        {
            foreach (ESWebApiFld fld in t.Flds)
            {
                if (fld.ApiFId == apiFId)
                {
                    return fld;
                }
            }
        }
        if (this.RequestHeaders != null)
        {
            foreach (ESWebApiFld fld in this.RequestHeaders.Flds)
            {
                if (fld.ApiFId == apiFId)
                {
                    return fld;
                }
            }
        }
        if (this.RequestQueryParams != null)
        {
            foreach (ESWebApiFld fld in this.RequestQueryParams.Flds)
            {
                if (fld.ApiFId == apiFId)
                {
                    return fld;
                }
            }
        }
        if (this.PathParams != null)
        {
            foreach (ESWebApiFld fld in this.PathParams.Flds)
            {
                if (fld.ApiFId == apiFId)
                {
                    return fld;
                }
            }
        }
        return null;
    }
    /// <summary>
    /// 数据结构中的属性值是否修改过
    /// </summary>
    internal bool IsDataChanged()
    {
        // Compares only the two JSON texts with their snapshots, so an edit to tabs or fields
        // alone does not count. Two nulls compare equal.
        return (this.RequestData_0 != this.RequestData) || (this.ResponseData_0 != this.ResponseData);
    }
    /// <summary>
    /// json数据遍历
    /// </summary>
    /// <param name="isRequest">是遍历请求或响应</param>
    public bool JsonValueTraverse(string json, bool isRequest)
    {
        // Picks the side to work on. JSON identical to what is already stored returns true at
        // once, leaving the existing tabs, names and ids untouched.
        ESWebApiTabs tabs;
        if (isRequest)
        {
            if (json == this.RequestData)
            {
                return true;
            }
            tabs = this.RequestTabs;
        }
        else
        {
            if (json == this.ResponseData)
            {
                return true;
            }
            tabs = this.ResponseTabs;
        }
        // ParseTabs receives the current tabs and, on success, replaces the local reference with a
        // fresh set that carries over the ids, names and settings of matching tabs and fields. The
        // stored tabs and JSON are swapped in only below, so a parse failure leaves the api
        // unchanged.
        var flag = this.ParseTabs(json, ref tabs);
        if (flag)
        {
            var num = 1;
            var num2 = 1;
            foreach (ESWebApiTab tab in tabs)
            {
                tab.IsRequest = isRequest;
                // A tab still without a name gets Name, a side tag and its 1-based position,
                // counting every tab whether named or not. Example: with Name "Order", an unnamed
                // second response tab becomes "Order_resp_t2".
                if (string.IsNullOrEmpty(tab.TabName))
                {
                    tab.TabName = Name + "_" + (isRequest ? "req_t" : "resp_t") + num.ToString();
                }
                num++;
                num2 = 1;
                foreach (ESWebApiFld fld in tab.Flds)
                {
                    // An unnamed field gets a name from MakeUniqueFldName, seeded with the JSON
                    // name taken from the field's path.
                    if (string.IsNullOrEmpty(fld.FldName))
                    {
                        fld.FldName = tab.MakeUniqueFldName(fld, tab.GetFldJsonNameByPath(fld.FldPath));
                    }
                    num2++;
                }
            }
            if (isRequest)
            {
                this.RequestTabs = tabs;
                this.RequestData = json;
            }
            else
            {
                this.ResponseTabs = tabs;
                this.ResponseData = json;
            }
        }
        return flag;
    }
    /// <summary>
    /// Turns JSON text into tabs. Empty text, or JSON that yields no path or only a single empty
    /// path, gives an empty tab set and returns true. Any exception, such as one from malformed
    /// JSON, is reported through SetErr together with the exception message and returns false;
    /// target then keeps the tabs it came in with.
    /// </summary>
    private bool ParseTabs(string json, ref ESWebApiTabs target)
    {
        try
        {
            var tabs = new ESWebApiTabs();
            if (string.IsNullOrEmpty(json))
            {
                target = tabs;
                return true;
            }
            List<string> path = new List<string>();
            // ESJsonHelper.JsonValueTraverse collects paths from the JSON into path, and BuildTabs
            // then groups them into tabs.
            ESJsonHelper.JsonValueTraverse(json, ref path, true);
            if ((path.Count == 0) || ((path.Count == 1) && string.IsNullOrEmpty(path[0])))
            {
                target = tabs;
                return true;
            }
            this.BuildTabs(path, ref tabs, target);
            target = tabs;
            return true;
        }
        catch (Exception exception)
        {
            SetErr(ResourceExternal.LoadResString("85819", "读取失败，请确认json数据格式是否正确。") + " " + exception.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
    /// <summary>
    /// Puts each path into a tab keyed by tab path and adds one field whose FldPath is the full
    /// path; tabs appear in the order their first path is met. Examples: "code" goes to the Simple
    /// tab "sample", "tags[0]" to the NonObjectArr tab "tags", "m[0][2]" to the NonObjectArr tab
    /// "m[0]", "items[0].name" to the ObjectArr tab "items", and "a[0].b[0].c" to the ObjectArr tab
    /// "a[0].b".
    /// </summary>
    private void BuildTabs(List<string> paths, ref ESWebApiTabs tabs, ESWebApiTabs oldTabs)
    {
        foreach (string path in paths)
        {
            string str;
            string str2;
            CESEnum_WebApiTabType simple;
            if (!path.Contains("[0]"))
            {
                str = "sample";
                str2 = path;
                simple = CESEnum_WebApiTabType.Simple;
            }
            else if (System.Text.RegularExpressions.Regex.IsMatch(path, @"\[0\]\[\d+\]$"))
            {
                // An element of an array nested inside an array: only the last index is cut off,
                // so the tab is the inner array.
                str = System.Text.RegularExpressions.Regex.Replace(path, @"\[\d+\]$", "");
                str2 = path;
                simple = CESEnum_WebApiTabType.NonObjectArr;
            }
            else if (path.EndsWith("[0]"))
            {
                str = path.Substring(0, path.Length - 3);
                str2 = path;
                simple = CESEnum_WebApiTabType.NonObjectArr;
            }
            else
            {
                // Any other path with [0] is a property inside an array of objects. The tab is
                // everything before the last [0], so each nested object array gets its own tab.
                var num = path.LastIndexOf("[0]");
                str = path.Substring(0, num);
                str2 = path;
                simple = CESEnum_WebApiTabType.ObjectArr;
            }
            // A tab already made for this tab path is reused, so later paths add their fields to
            // it.
            var tabByPath = tabs.GetTabByPath(str);
            if (tabByPath == null)
            {
                tabByPath = new ESWebApiTab(str, simple);
                tabs.Add(tabByPath);
            }
            tabByPath.Flds.Add(new ESWebApiFld(str2));
        }
        // Carries settings from the previous tabs onto the new ones, matching tabs by TabPath and
        // then fields by FldPath. Tabs or fields with a new path keep their fresh defaults, and
        // old ones whose path no longer appears are dropped. For a tab, TabName_0 is set to the
        // carried-over current name; a field copies both its name and its name snapshot from the
        // old field.
        if ((oldTabs != null) && (oldTabs.Count >= 0))
        {
            foreach (ESWebApiTab tab in tabs)
            {
                var tabByPath = oldTabs.GetTabByPath(tab.TabPath);
                if (tabByPath != null)
                {
                    tab.ApiTId = tabByPath.ApiTId;
                    tab.ApiTId_0 = tabByPath.ApiTId_0;
                    tab.TabName = tabByPath.TabName;
                    tab.TabName_0 = tab.TabName;
                    foreach (ESWebApiFld fld in tab.Flds)
                    {
                        var fldByPath = tabByPath.Flds.GetFldByPath(fld.FldPath);
                        if (fldByPath != null)
                        {
                            fld.ApiFId = fldByPath.ApiFId;
                            fld.ApiFId_0 = fldByPath.ApiFId_0;
                            fld.FldName = fldByPath.FldName;
                            fld.FldName_0 = fldByPath.FldName_0;
                            fld.DefaultVal = fldByPath.DefaultVal;
                            fld.IsShow = fldByPath.IsShow;
                            fld.SuccCode = fldByPath.SuccCode;
                            fld.BaseType = fldByPath.BaseType;
                            fld.DataType = fldByPath.DataType;
                            fld.InnerType = fldByPath.InnerType;
                            fld.InnerType_0 = fldByPath.InnerType_0;
                            fld.L = fldByPath.L;
                            fld.IgnoreQuotation = fldByPath.IgnoreQuotation;
                        }
                    }
                }
            }
        }
    }
    /// <summary>
    /// Rebuilds one side from a list of paths instead of JSON text. The JSON text comes from
    /// ESJsonHelper.CreateJsonByPath, and the tabs come from BuildTabs with previous settings
    /// carried over. Unlike JsonValueTraverse, it names no unnamed tab or field. An empty list
    /// clears that side's JSON and tabs.
    /// </summary>
    public bool RefreshJson(List<string> jsonPath, bool isRequest)
    {
        var msg = "";
        try
        {
            if (jsonPath.Count > 0)
            {
                // msg is set before any work so the catch can put the side-specific text in front
                // of the exception message.
                msg = isRequest ? ResourceExternal.LoadResString("85831", "body参数设置不正确。"):ResourceExternal.LoadResString("85832", "返回参数设置不正确。");
                if (isRequest)
                {
                    // The JSON text is stored first; if a later step throws, RequestData has
                    // already changed while RequestTabs still holds the old set.
                    this.RequestData = ESJsonHelper.CreateJsonByPath(jsonPath);
                    var tabs = new ESWebApiTabs();
                    // BuildTabs reads the old RequestTabs before they are replaced, so ids and
                    // settings survive the rebuild.
                    this.BuildTabs(jsonPath, ref tabs, this.RequestTabs);
                    foreach (ESWebApiTab tab in tabs)
                    {
                        tab.IsRequest = true;
                    }
                    this.RequestTabs = tabs;
                }
                else
                {
                    this.ResponseData = ESJsonHelper.CreateJsonByPath(jsonPath);
                    var tabs = new ESWebApiTabs();
                    this.BuildTabs(jsonPath, ref tabs, this.ResponseTabs);
                    foreach (ESWebApiTab tab in tabs)
                    {
                        tab.IsRequest = false;
                    }
                    this.ResponseTabs = tabs;
                }
            }
            else
            {
                if (isRequest)
                {
                    this.RequestData = "";
                    this.RequestTabs = new ESWebApiTabs();
                }
                else
                {
                    this.ResponseData = "";
                    this.ResponseTabs = new ESWebApiTabs();
                }
            }
            return true;
        }
        catch (Exception exception)
        {
            SetErr(msg+" "+exception.Message, CESEnum_ErrType.Customed, "");
            return false;
        }
    }
    /// <summary>
    /// Sends the request and checks the reply; queryParam, body and headers are normally the
    /// outputs of GreateRequestData. On success resp holds the raw response and the method returns
    /// true. On any exception resp holds the exception message and it returns false. Either way,
    /// msg ends up as the text ResourceExternal.ErrMsg builds from the template, the name, method
    /// and url, and the request log.
    /// </summary>
    public bool Call(string queryParam, string body,Dictionary<string,string> headers,ref string resp, ref string msg)
    {
        // str3 is a readable log of the request, with each query pair, the body and each header on
        // its own indented line. Example: queryParam "a=1&b=2" adds the lines "a=1" and "b=2"
        // under QueryParam.
        var str = "";
        string str3 = "\r\n";
        str3 = str3 + "    QueryParam:\r\n";
        if (!string.IsNullOrEmpty(queryParam))
        {
            var strArray = queryParam.Split(new[] { '&' });
            foreach (var str4 in strArray)
            {
                str3 = str3 + "      " + str4 + "\r\n";
            }
        }
        str3 = str3 + "    Body:\r\n";
        if (!string.IsNullOrEmpty(body))
        {
            str3 = str3 + "      " + body + "\r\n";
        }
        str3 = str3 + "    Header:\r\n";
        // headers must not be null: this loop runs before the try, so a null would escape the
        // method instead of ending in the catch.
        foreach (var str5 in headers.Keys)
        {
            str3 = str3 + "      " + str5 + "="+headers[str5] + "\r\n";
        }
        try
        {
            msg = ResourceExternal.LoadResString("85820", "调用Api @ \r\n  请求数据： @ ");
            if (string.IsNullOrEmpty(ApiUrl))
            {
                ThrowError(ResourceExternal.LoadResString("85821","请求地址不存在"));
            }
            
            str = ESHttpHelper.Call(ApiUrl, queryParam, body, headers, Method,true);
            resp = str;
            // The return code is checked only when a response sample has been designed.
            // CheckReturnCode gives an empty string for success and error text otherwise, and that
            // text is handed to ThrowError.
            if (!string.IsNullOrEmpty(ResponseData))
            {
                var str2 = CheckReturnCode(str);
                if (!string.IsNullOrEmpty(str2))
                {
                    ThrowError(str2);
                }
            }
            return true;
        }
        catch (Exception exception)
        {
            resp = exception.Message;
           
            return false;
        }
        finally
        {
            // The finally runs on both paths, so msg is built from the template even when the call
            // failed.
            msg = ResourceExternal.ErrMsg(msg, Name + "(" + Method + " " + ApiUrl + ")", str3);
        }
    }
    /// <summary>
    /// Decides whether a response means success. It returns an empty string on success, a fixed
    /// message when no response field is found as the return code, and the whole response JSON as
    /// error text when the check fails. The rule is read from that field's SuccCode XML: attribute
    /// op1 gives the operator, defaulting to "=", and attribute v gives the expected value.
    /// </summary>
    private string CheckReturnCode(string respJson)
    {
        var str = "";
        var tab = ResponseTabs.GetReturnCodeFld();
        if(tab == null)
        {
            str = ResourceExternal.LoadResString("85822", "解析返回结果时，未找到返回码对应的字段。");
            return str;
        }
        // Parsing first makes malformed response JSON throw here, and Call catches the exception;
        // the parsed result is not kept.
        Newtonsoft.Json.Linq.JToken.Parse(respJson);
        var str2 = ESJsonHelper.JsonSelectToken_1_String(respJson,tab.FldPath);
        // Both sides are lowercased, and double quotes around the expected value are removed. So
        // an actual "OK" matches v="\"ok\"" under "=".
        str2 = str2.ToLower();
        var xmlDocument = new System.Xml.XmlDocument();
        // SuccCode must be well-formed XML with a root element; otherwise LoadXml throws and the
        // exception reaches the catch in Call.
        xmlDocument.LoadXml(tab.SuccCode);
        System.Xml.XmlElement elemNode = xmlDocument.DocumentElement;
        var str4 = Pubfunc.getNodeAttr(elemNode, "op1", "=");
        var str5 = Pubfunc.getNodeAttr(elemNode, "v", "");
        if (str5.StartsWith("\"") && str5.EndsWith("\""))
        {
            str5 = str5.Substring(1, str5.Length - 2);
        }
        str5 = str5.ToLower();
        // The ordered operators compare as doubles, and only when both texts are numeric;
        // otherwise the check fails. Example: actual "200" with op1 ">" and v "0" gives 200 > 0,
        // which is success; actual "abc" with ">" fails.
        bool flag = Pubfunc.IsNumeric(str5) && Pubfunc.IsNumeric(str2);
        var flag2 = false;
        // An operator not listed here leaves flag2 false, so it counts as success.
        switch (str4)
        {
            // For the two null tests, an empty value counts as null: "is not null" succeeds on any
            // non-empty value, and "is null" succeeds on an empty one.
            case "is not null":
                if (!string.IsNullOrEmpty(str2))
                {
                    return str;
                }
                flag2 = true;
                break;

            case "is null":
                if (string.IsNullOrEmpty(str2))
                {
                    return str;
                }
                flag2 = true;
                break;

            case "=":
                if (!(str2 != str5))
                {
                    break;
                }
                flag2 = true;
                break;

            case "<>":
                if (!(str2 == str5))
                {
                    break;
                }
                flag2 = true;
                break;

            case ">":
                if (!(flag))
                {
                    flag2 = true;
                }
                else if (double.Parse(str2) <= double.Parse(str5))
                {
                    flag2 = true;
                }
                break;

            case "<":
                if (!(flag))
                {
                    flag2 = true;
                }
                else if (double.Parse(str2) >= double.Parse(str5))
                {
                    flag2 = true;
                }
                break;

            case ">=":
                if (!(flag))
                {
                    flag2 = true;
                }
                else if (double.Parse(str2) < double.Parse(str5))
                {
                    flag2 = true;
                }
                break;

            case "<=":
                if (!(flag))
                {
                    flag2 = true;
                }
                else if (double.Parse(str2) > double.Parse(str5))
                {
                    flag2 = true;
                }
                break;
        }
        if (flag2)
        {
            str = respJson;
        }
        return str;
    }
    /// <summary>
    /// Fills the request from a DataSet whose tables are named after the tabs. Header and query
    /// values come from row 0 of their tab's table, under the column named by the field's ApiFId.
    /// Path values are put into ApiUrl, and the body is built as a form string or as JSON. On any
    /// exception the error goes to SetErr and the method returns false; the outputs may then be
    /// only partly filled.
    /// </summary>
    public bool GreateRequestData(DataSet ds, ref string queryParam, ref string body,ref Dictionary<string,string> headers)
    {
        try
        {
            queryParam = "";
            body = "";
            headers = new Dictionary<string, string>();
            // A null header or query value becomes 0 for numbers and "" for strings, dates and
            // long text; other base types keep null. Header keys are field paths, so a repeated
            // path makes Dictionary.Add throw and ends in the catch.
            if (this.RequestHeaders != null)
            {
                foreach (ESWebApiFld fld in this.RequestHeaders.Flds)
                {
                    var tabName = this.RequestHeaders.TabName;
                    object obj2 = GetDsValue(ds, tabName, fld.ApiFId.ToString(), 0);
                    switch (fld.BaseType)
                    {
                        case CESEnum_BaseType.esBaseTypeNum:
                            if (obj2 == null)
                            {
                                obj2 = 0;
                            }
                            break;

                        case CESEnum_BaseType.esBaseTypeString:
                        case CESEnum_BaseType.esBaseTypeDate:
                        case CESEnum_BaseType.esBaseTypeNText:
                            if (obj2 == null)
                            {
                                obj2 = "";
                            }
                            break;
                    }
                    headers.Add(fld.FldPath, obj2.ToString());
                }
            }
            if (this.RequestQueryParams != null)
            {
                foreach (ESWebApiFld fld in this.RequestQueryParams.Flds)
                {
                    var tabName = this.RequestQueryParams.TabName;
                    object obj2 = GetDsValue(ds, tabName, fld.ApiFId.ToString(), 0);
                    switch (fld.BaseType)
                    {
                        case CESEnum_BaseType.esBaseTypeNum:
                            if (obj2 == null)
                            {
                                obj2 = 0;
                            }
                            break;

                        case CESEnum_BaseType.esBaseTypeString:
                        case CESEnum_BaseType.esBaseTypeDate:
                        case CESEnum_BaseType.esBaseTypeNText:
                            if (obj2 == null)
                            {
                                obj2 = "";
                            }
                            break;
                    }
                    // Each pair is written as FldPath=value and added to queryParam by
                    // Pubfunc.f_appItemToList, with "&" as the separator.
                    Pubfunc.f_appItemToList(string.Format("{0}={1}", fld.FldPath, obj2.ToString()), ref queryParam, "&", false);
                }
            }
            if (this.PathParams != null)
            {
                // Example: ApiUrl ".../u/uid" with a field named "uid" and value 7 becomes
                // ".../u/7", and apiUrlBuilt remembers it. The next call finds ApiUrl equal to
                // apiUrlBuilt, reuses ".../u/uid" as the base and can put in 8. If ApiUrl was
                // edited in between, the edited url becomes the new base.
                if ((apiUrlBuilt == null) || (ApiUrl != apiUrlBuilt))
                {
                    apiUrlBase = ApiUrl;
                }
                var url = apiUrlBase;
                foreach (ESWebApiFld fld in this.PathParams.Flds)
                {
                    string str2 = this.PathParams.TabName;
                    object obj2 = GetDsValue(ds, str2, fld.ApiFId.ToString(), 0);
                    if (obj2 == null)
                    {
                        obj2 = "";
                    }
                    // Path parameters are put in by plain text replacement of each field's FldName
                    // in the url. Each call starts from the url as it was before any values were
                    // put in, and ApiUrl is then set to the result.
                    url = url.Replace(fld.FldName, obj2.ToString());
                }
                ApiUrl = url;
                apiUrlBuilt = url;
            }
            // With no request JSON designed there is no body; headers, query and url are already
            // done at this point.
            if (string.IsNullOrEmpty(this.RequestData))
            {
                return true;
            }
            // The first header whose key is contenttype or content-type, in any letter case,
            // decides the format. A value containing x-www-form-urlencoded switches the body to
            // form encoding.
            bool flag = false;
            if((headers!=null)&&(headers.Count> 0))
            {
                foreach (var k in headers.Keys)
                {
                    if((k.ToLower() == "contenttype")||(k.ToLower() == "content-type"))
                    {
                        if(headers[k].ToLower().Contains("x-www-form-urlencoded"))
                        {
                            flag = true;
                        }
                        break;
                    }
                }
            }
            if(flag)
            {
                // A form body uses only the simple tab: each field is read from row 0 under its
                // JSON column name and added as FldPath=value, separated by "&". Array tabs are
                // left out, and null values get the same defaults as headers.
                if (this.RequestTabs.SimpleTab != null)
                {
                    var simpleTab = this.RequestTabs.SimpleTab;
                    foreach (ESWebApiFld fld in simpleTab.Flds)
                    {
                        var tabName = simpleTab.TabName;
                        var fld2 = simpleTab.GetFldJsonName(fld.ApiFId);
                        object val = GetDsValue(ds, tabName, fld2, 0);
                        switch (fld.BaseType)
                        {
                            case CESEnum_BaseType.esBaseTypeNum:
                                if (val == null)
                                {
                                    val = 0;
                                }
                                break;

                            case CESEnum_BaseType.esBaseTypeString:
                            case CESEnum_BaseType.esBaseTypeNText:
                                if (val == null)
                                {
                                    val = "";
                                }
                                break;

                            case CESEnum_BaseType.esBaseTypeDate:
                                if (val == null)
                                {
                                    val = "";
                                }
                                break;
                        }
                        Pubfunc.f_appItemToList(string.Format("{0}={1}", fld.FldPath, val.ToString()), ref body, "&", false);
                    }
                }
            }
            else
            {
                // oldJToken stays an untouched copy of the designed sample and is used to restore
                // arrays; tToken is filled in and becomes the body.
                var oldJToken = Newtonsoft.Json.Linq.JToken.Parse(this.RequestData);
                var tToken = Newtonsoft.Json.Linq.JToken.Parse(this.RequestData);
                foreach (ESWebApiTab tab in this.RequestTabs)
                {
                    if (tab.TabType != CESEnum_WebApiTabType.Simple)
                    {
                        // An array can be missing from tToken when an earlier tab emptied the
                        // array that contained it. Its owning property is then copied back from
                        // the sample: into the first element when the root is an array, otherwise
                        // into the matching object found by walking up from the array in the
                        // sample.
                        var jToken = tToken.SelectToken(tab.TabPath);
                        if (jToken == null)
                        {
                            if (tToken.Type == Newtonsoft.Json.Linq.JTokenType.Array)
                            {
                                tToken.First.Last.AddAfterSelf(oldJToken.SelectToken(tab.TabPath).Parent);
                            }
                            else
                            {
                                tToken.SelectToken(oldJToken.SelectToken(tab.TabPath).Parent.Parent.Parent.Path, true).First.Last.AddAfterSelf(oldJToken.SelectToken(tab.TabPath).Parent);
                            }
                            jToken = tToken.SelectToken(tab.TabPath, true);
                        }
                        bool unKnowFld = false;
                        // For object arrays, the properties of the first sample element are
                        // checked against the tab's fields. A single property with no field sets
                        // unKnowFld, which selects the per-row cloning path below so that such
                        // properties are kept in every row.
                        if (tab.TabType == CESEnum_WebApiTabType.ObjectArr)
                        {
                            for (var child = jToken.First.First; child != null; child = child.Next)
                            {
                                var fldByPath = tab.Flds.GetFldByPath(child.Path);
                                unKnowFld = fldByPath == null;
                                if (unKnowFld) break;
                            }
                        }
                        // bakToken keeps the whole document with the sample element still in
                        // place, taken before the array is emptied; each row below starts from a
                        // copy of it.
                        var bakToken = tToken.DeepClone();
                        while (jToken.First != null)
                        {
                            jToken.First.Remove();
                        }
                        // The tab's table must exist in ds. With no rows, the array is left empty.
                        if (ds.Tables[tab.TabName].Rows.Count == 0)
                        {
                            continue;
                        }
                        if (tab.TabType == CESEnum_WebApiTabType.ObjectArr)
                        {
                            if (unKnowFld)
                            {
                                // For each row, the whole saved document is cloned and every field
                                // value is written at its FldPath, which points into the sample
                                // element. The first element of the array at the same path is then
                                // appended. Number fields follow InnerType: "int", "bigint", or
                                // decimal otherwise, with null read as "0".
                                for (int i = 0; i < ds.Tables[tab.TabName].Rows.Count; i++)
                                {
                                    var token4 = bakToken.DeepClone();
                                    foreach (ESWebApiFld fld in tab.Flds)
                                    {
                                        object val = GetDsValue(ds, tab.TabName, tab.GetFldJsonName(fld.ApiFId), i);
                                        switch (fld.BaseType)
                                        {
                                            case CESEnum_BaseType.esBaseTypeNum:
                                                if (fld.InnerType == "int")
                                                {
                                                    ESJsonHelper.SetV_1_int(token4, fld.FldPath, int.Parse(val == null ? "0" : val.ToString()), true);
                                                }
                                                else if (fld.InnerType == "bigint")
                                                {
                                                    ESJsonHelper.SetV_1_long(token4, fld.FldPath, long.Parse(val == null ? "0" : val.ToString()), true);
                                                }
                                                else
                                                {
                                                    ESJsonHelper.SetV_1_decimal(token4, fld.FldPath, decimal.Parse(val == null ? "0" : val.ToString()), true);
                                                }
                                                break;

                                            case CESEnum_BaseType.esBaseTypeString:
                                            case CESEnum_BaseType.esBaseTypeNText:
                                                if (fld.IgnoreQuotation)
                                                {
                                                    // With IgnoreQuotation set, the raw value goes
                                                    // through SetV_1_bool instead of being written as a
                                                    // string.
                                                    ESJsonHelper.SetV_1_bool(token4, fld.FldPath, val, true);
                                                    break;
                                                }
                                                ESJsonHelper.SetV_1_string(token4, fld.FldPath, (val == null) ? "" : val.ToString(), true);
                                                break;

                                            case CESEnum_BaseType.esBaseTypeDate:
                                                ESJsonHelper.SetV_1_string(token4, fld.FldPath, (val == null) ? "" : val.ToString(), true);
                                                break;
                                        }
                                    }
                                    // The first element goes in with AddFirst because the emptied
                                    // array has no Last to attach after.
                                    if (jToken.First == null)
                                    {
                                        ((Newtonsoft.Json.Linq.JArray)jToken).AddFirst(token4.SelectToken(jToken.Path, true).First);
                                    }
                                    else
                                    {
                                        jToken.Last.AddAfterSelf(token4.SelectToken(jToken.Path, true).First);
                                    }
                                }
                            }
                            else
                            {
                                // When every property has a field, the table is serialized whole.
                                // A column whose name equals GetFldJsonName for the field's ApiFId
                                // is renamed to GetFldJsonNameByPath of its FldPath, and this
                                // renaming stays on the caller's DataSet. Json.NET writes a
                                // DataTable as an array with one object per row, holding every
                                // column, including columns with no field.
                                foreach (ESWebApiFld fldn in tab.Flds)
                                {
                                    for (var j = 0; j < ds.Tables[tab.TabName].Columns.Count; j++)
                                    {
                                        if (ds.Tables[tab.TabName].Columns[j].ColumnName == tab.GetFldJsonName(fldn.ApiFId))
                                        {
                                            ds.Tables[tab.TabName].Columns[j].ColumnName = tab.GetFldJsonNameByPath(fldn.FldPath);
                                            break;
                                        }
                                    }
                                }
                                var tableJson = Newtonsoft.Json.JsonConvert.SerializeObject(ds.Tables[tab.TabName]);
                                var tableToken = Newtonsoft.Json.Linq.JToken.Parse(tableJson);
                                // The serialized elements are then added to the emptied array in
                                // row order.
                                var tableTokenChild = tableToken.First;
                                ((Newtonsoft.Json.Linq.JArray)jToken).AddFirst(tableTokenChild);
                                for (; tableTokenChild.Next != null; tableTokenChild = tableTokenChild.Next)
                                {
                                    jToken.Last.AddAfterSelf(tableTokenChild.Next);
                                }
                            }
                        }
                        else if (tab.TabType == CESEnum_WebApiTabType.NonObjectArr)
                        {
                            // Arrays of plain values take the first column of each row, turned
                            // into a JSON value by ESJsonHelper.NewJValue using that column's
                            // type.
                            Type type = ds.Tables[tab.TabName].Columns[0].DataType;
                            for (int i = 0; i < ds.Tables[tab.TabName].Rows.Count; i++)
                            {
                                object obj3 = ds.Tables[tab.TabName].Rows[i][0];
                                Newtonsoft.Json.Linq.JValue value4 = ESJsonHelper.NewJValue(type, obj3);
                                if (i == 0)
                                {
                                    ((Newtonsoft.Json.Linq.JArray)jToken).AddFirst(value4);
                                }
                                else
                                {
                                    jToken.Last.AddAfterSelf(value4);
                                }
                            }
                        }
                    }
                }
                // Simple-tab fields are written into tToken at their paths from row 0, using the
                // same type rules as object-array rows. Example: a field with InnerType "int" and
                // value 12 is written as the number 12.
                if (this.RequestTabs.SimpleTab != null)
                {
                    var simpleTab = this.RequestTabs.SimpleTab;
                    foreach (ESWebApiFld fld in simpleTab.Flds)
                    {
                        var tabName = simpleTab.TabName;
                        var fld2 = simpleTab.GetFldJsonName(fld.ApiFId);
                        var val = GetDsValue(ds, tabName, fld2, 0);
                        switch (fld.BaseType)
                        {
                            case CESEnum_BaseType.esBaseTypeNum:
                                if (fld.InnerType == "int")
                                {
                                    ESJsonHelper.SetV_1_int(tToken, fld.FldPath, int.Parse(val == null ? "0" : val.ToString()), true);
                                }
                                else if (fld.InnerType == "bigint")
                                {
                                    ESJsonHelper.SetV_1_long(tToken, fld.FldPath, long.Parse(val == null ? "0" : val.ToString()), true);
                                }
                                else
                                {
                                    ESJsonHelper.SetV_1_decimal(tToken, fld.FldPath, decimal.Parse(val == null ? "0" : val.ToString()), true);
                                }
                                break;

                            case CESEnum_BaseType.esBaseTypeString:
                            case CESEnum_BaseType.esBaseTypeNText:
                                if (fld.IgnoreQuotation)
                                {
                                    ESJsonHelper.SetV_1_bool(tToken, fld.FldPath, val, true);
                                    break;
                                }
                                ESJsonHelper.SetV_1_string(tToken, fld.FldPath, (val == null) ? "" : val.ToString(), true);
                                break;

                            case CESEnum_BaseType.esBaseTypeDate:
                                ESJsonHelper.SetV_1_string(tToken, fld.FldPath, (val == null) ? "" : val.ToString(), true);
                                break;
                        }
                    }
                }
                // Json.NET's default settings produce compact, unindented text.
                body = Newtonsoft.Json.JsonConvert.SerializeObject(tToken);
            }


            return true;
        }
        catch (Exception exception)
        {
            this.SetErr(exception);
            return false;
        }
    }

    /// <summary>
    /// Returns the cell at the given row and column of the named table, or null when ds, the table,
    /// its rows or the column is missing or empty. A cell holding a database null comes back as
    /// DBNull.Value rather than null.
    /// </summary>
    private object GetDsValue(DataSet ds, string tabName, string colName, int row)
    {
        if ((ds == null) || (ds.Tables == null) || (ds.Tables.Count == 0))
        {
            return null;
        }
        if (!ds.Tables.Contains(tabName))
        {
            return null;
        }
        if (ds.Tables[tabName].Rows == null)
        {
            return null;
        }
        if (ds.Tables[tabName].Rows.Count == 0)
        {
            return null;
        }
        if (ds.Tables[tabName].Columns == null)
        {
            return null;
        }
        if (ds.Tables[tabName].Columns.Count == 0)
        {
            return null;
        }
        if (!ds.Tables[tabName].Columns.Contains(colName))
        {
            return null;
        }
        return ds.Tables[tabName].Rows[row][colName];
    }
    /// <summary>
    /// Writes the api as a webApi element, with its settings as attributes and booleans as "1" or
    /// "0". A ReqTabs child and then a ResTabs child are appended whenever the overload below
    /// returns one.
    /// </summary>
    internal System.Xml.XmlElement ToXmlNode(System.Xml.XmlDocument doc)
    {
        System.Xml.XmlElement node = doc.CreateElement("webApi");
        node.SetAttribute("Name", Name);
        node.SetAttribute("OtherCanDesign", OtherCanDesign ? "1" : "0");
        node.SetAttribute("RequestData", RequestData);
        node.SetAttribute("ResponseData", ResponseData);
        node.SetAttribute("ApiUrl", ApiUrl);
        node.SetAttribute("IsDataSource", IsDataSource ? "1" : "0");
        node.SetAttribute("ClassFullName", ClassFullName);
        node.SetAttribute("Method", Method);
        var xmlNode = ToXmlNode(doc, true);
        if (xmlNode != null)
        {
            node.AppendChild(xmlNode);
        }
        xmlNode = ToXmlNode(doc, false);
        if (xmlNode != null)
        {
            node.AppendChild(xmlNode);
        }
        return node;
    }
    /// <summary>
    /// Writes one side's tabs with their fields, giving tab type and base type as integers. Null
    /// comes back only when the side has no tabs and all three special tabs are null, so an empty
    /// ResTabs element still appears when only those tabs exist. The header, query and path tabs
    /// are written under ReqTabs only, after the body tabs and in that order.
    /// </summary>
    private System.Xml.XmlElement ToXmlNode(System.Xml.XmlDocument doc, bool isRequest)
    {
        var tabs = isRequest ? RequestTabs : ResponseTabs;
        if (((tabs.Count == 0) && (RequestHeaders == null)) && ((RequestQueryParams == null) && (PathParams == null)))
        {
            return null;
        }
        var str = isRequest ? "ReqTabs" : "ResTabs";
        var element = doc.CreateElement(str);
        foreach (ESWebApiTab tab in tabs)
        {
            var element2 = doc.CreateElement("tab");
            element2.SetAttribute("TabName", tab.TabName);
            element2.SetAttribute("TabPath", tab.TabPath);
            element2.SetAttribute("TabType", ((int)tab.TabType).ToString());
            element2.SetAttribute("IsRequest", tab.IsRequest ? "1" : "0");
            element.AppendChild(element2);
            foreach (ESWebApiFld fld in tab.Flds)
            {
                var element3 = doc.CreateElement("fld");
                element3.SetAttribute("FldName", fld.FldName);
                element3.SetAttribute("FldPath", fld.FldPath);
                element3.SetAttribute("DefaultVal", fld.DefaultVal);
                element3.SetAttribute("IsShow", fld.IsShow ? "1" : "0");
                element3.SetAttribute("SuccCode", fld.SuccCode);
                element3.SetAttribute("DataType", fld.DataType);
                element3.SetAttribute("BaseType", ((int)fld.BaseType).ToString());
                element3.SetAttribute("InnerType", fld.InnerType);
                element3.SetAttribute("L", fld.L.ToString());
                element3.SetAttribute("D", fld.D.ToString());
                element3.SetAttribute("IgnoreQuotation", fld.IgnoreQuotation ? "1" : "0");
                element2.AppendChild(element3);
            }
        }
        if (this.RequestHeaders != null)
        {
            if (isRequest)
            {
                System.Xml.XmlElement tabNode = doc.CreateElement("tab");
                tabNode.SetAttribute("TabName", this.RequestHeaders.TabName);
                tabNode.SetAttribute("TabPath", this.RequestHeaders.TabPath);
                tabNode.SetAttribute("TabType", ((int)this.RequestHeaders.TabType).ToString());
                tabNode.SetAttribute("IsRequest", this.RequestHeaders.IsRequest ? "1" : "0");
                element.AppendChild(tabNode);
                foreach (ESWebApiFld fld in this.RequestHeaders.Flds)
                {
                    var fldNode = doc.CreateElement("fld");
                    fldNode.SetAttribute("FldName", fld.FldName);
                    fldNode.SetAttribute("FldPath", fld.FldPath);
                    fldNode.SetAttribute("DefaultVal", fld.DefaultVal);
                    fldNode.SetAttribute("IsShow", fld.IsShow ? "1" : "0");
                    fldNode.SetAttribute("SuccCode", fld.SuccCode);
                    fldNode.SetAttribute("DataType", fld.DataType);
                    fldNode.SetAttribute("BaseType", ((int)fld.BaseType).ToString());
                    fldNode.SetAttribute("InnerType", fld.InnerType);
                    fldNode.SetAttribute("L", fld.L.ToString());
                    fldNode.SetAttribute("D", fld.D.ToString());
                    fldNode.SetAttribute("IgnoreQuotation", fld.IgnoreQuotation ? "1" : "0");
                    tabNode.AppendChild(fldNode);
                }
            }
        }
        if (this.RequestQueryParams != null)
        {
            if (isRequest)
            {
                System.Xml.XmlElement tabNode = doc.CreateElement("tab");
                tabNode.SetAttribute("TabName", this.RequestQueryParams.TabName);
                tabNode.SetAttribute("TabPath", this.RequestQueryParams.TabPath);
                tabNode.SetAttribute("TabType", ((int)this.RequestQueryParams.TabType).ToString());
                tabNode.SetAttribute("IsRequest", this.RequestQueryParams.IsRequest ? "1" : "0");
                element.AppendChild(tabNode);
                foreach (ESWebApiFld fld in this.RequestQueryParams.Flds)
                {
                    var fldNode = doc.CreateElement("fld");
                    fldNode.SetAttribute("FldName", fld.FldName);
                    fldNode.SetAttribute("FldPath", fld.FldPath);
                    fldNode.SetAttribute("DefaultVal", fld.DefaultVal);
                    fldNode.SetAttribute("IsShow", fld.IsShow ? "1" : "0");
                    fldNode.SetAttribute("SuccCode", fld.SuccCode);
                    fldNode.SetAttribute("DataType", fld.DataType);
                    fldNode.SetAttribute("BaseType", ((int)fld.BaseType).ToString());
                    fldNode.SetAttribute("InnerType", fld.InnerType);
                    fldNode.SetAttribute("L", fld.L.ToString());
                    fldNode.SetAttribute("D", fld.D.ToString());
                    fldNode.SetAttribute("IgnoreQuotation", fld.IgnoreQuotation ? "1" : "0");
                    tabNode.AppendChild(fldNode);
                }
            }
        }
        if (this.PathParams != null)
        {
            if (isRequest)
            {
                System.Xml.XmlElement tabNode = doc.CreateElement("tab");
                tabNode.SetAttribute("TabName", this.PathParams.TabName);
                tabNode.SetAttribute("TabPath", this.PathParams.TabPath);
                tabNode.SetAttribute("TabType", ((int)this.PathParams.TabType).ToString());
                tabNode.SetAttribute("IsRequest", this.PathParams.IsRequest ? "1" : "0");
                element.AppendChild(tabNode);
                foreach (ESWebApiFld fld in this.PathParams.Flds)
                {
                    var fldNode = doc.CreateElement("fld");
                    fldNode.SetAttribute("FldName", fld.FldName);
                    fldNode.SetAttribute("FldPath", fld.FldPath);
                    fldNode.SetAttribute("DefaultVal", fld.DefaultVal);
                    fldNode.SetAttribute("IsShow", fld.IsShow ? "1" : "0");
                    fldNode.SetAttribute("SuccCode", fld.SuccCode);
                    fldNode.SetAttribute("DataType", fld.DataType);
                    fldNode.SetAttribute("BaseType", ((int)fld.BaseType).ToString());
                    fldNode.SetAttribute("InnerType", fld.InnerType);
                    fldNode.SetAttribute("L", fld.L.ToString());
                    fldNode.SetAttribute("D", fld.D.ToString());
                    fldNode.SetAttribute("IgnoreQuotation", fld.IgnoreQuotation ? "1" : "0");
                    tabNode.AppendChild(fldNode);
                }
            }
        }
        return element;
    }
    /// <summary>
    /// Names of system columns by kind. GetParentRela reads the sysRn and sysPRN entries, which
    /// must be present or the dictionary lookup throws.
    /// </summary>
    public Dictionary<CESEnum_SysFld_WebApi, string> WepApiSysFld = new Dictionary<CESEnum_SysFld_WebApi, string>();

    //json格式的父子表关联表达式
    public string GetParentRela(ESWebApiTabs tabs)
    {
        // Links each array tab that has a parent tab, as found by ParentApiTId from its path, with
        // a join from the parent's sysRn column to the child's sysPRN column. Example: parent "P",
        // child "C", sysRn "rn" and sysPRN "prn" give <join left="P.rn" op="*=" right="C.prn"
        // leftT="0" rightT="0" />. All joins are wrapped in one joins element; with no join, an
        // empty string is returned.
        var re = "";
        var childRela = "<join left=\"{0}.{1}\" op=\"*=\" right=\"{2}.{3}\" leftT=\"0\" rightT=\"0\" />";
        ESWebApiTab pTab = null;
        foreach(ESWebApiTab tab in tabs)
        {
            if((tab.TabType == CESEnum_WebApiTabType.NonObjectArr)||(tab.TabType == CESEnum_WebApiTabType.ObjectArr))
            {
                pTab = tabs.ParentApiTId(tab.TabPath);
                if(pTab!=null)
                {
                    re = re + string.Format(childRela, pTab.TabName, WepApiSysFld[CESEnum_SysFld_WebApi.sysRn], tab.TabName, WepApiSysFld[CESEnum_SysFld_WebApi.sysPRN]);
                }
            }
        }
        if(re.Length > 0)
        {
            re = string.Format("<joins>{0}</joins>",re);
        }
        return re;
    }
}
