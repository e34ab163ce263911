namespace EsWeb.Models
{
    /// <summary>The ret values of an ApiResult: 0 success, -1 an error whose text is msg.</summary>
    public static class ApiResultType
    {
        public const int Success = 0;
        public const int Error = -1;
    }
}

namespace EsWeb.Controllers
{
    /// <summary>The error codes of the open API (WebApiController); the texts are WebApiBaseController.errCodeDic's.</summary>
    public static class errCode
    {
        public const int success = 0;
        public const int invalidReqParams = 106;
        public const int notAllCallCallbackWebService = 107;
        public const int invalidPageSize = 108;
        public const int reportNotExist = 109;
        public const int caseNotExist = 110;
        public const int queryNotExist = 111;
        public const int notAllCallQuery = 112;
    }
}
