/*
 * Exception carrying an HTTP status code and reason phrase, exposed through getters and formatted
 * by ToString. No message is passed to the base Exception, so Message keeps its default text.
 */
using System;

namespace qcloudsms_csharp.httpclient
{
    public class HTTPException : Exception
    {
        int statusCode;

        string reason;

        public HTTPException(int statusCode, string reason)
        {
            this.statusCode = statusCode;
            this.reason = reason;
        }


        public override string ToString()
        {
            return String.Format("HTTPException [statusCode={0}, reason={1}]", statusCode, reason);
        }


        /**
        * 获取HTTP响应状态码
        */
        public int getStatusCode()
        {
            return statusCode;
        }


        /**
        * 获取HTTP响应状态码描述
        */
        public string getReason()
        {
            return reason;
        }
    }
}
