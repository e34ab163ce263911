/*
 * Static helpers for reaching external systems. Call sends an HTTP request with an optional body
 * and returns the response text. UploadFile streams a local file as multipart/form-data.
 * InvokeWebService downloads a WSDL, compiles a client proxy in memory and calls one of its
 * methods through reflection. DownloadFile saves a response body to disk under a random name with
 * a guessed extension. Before connecting, each one replaces process-wide ServicePointManager
 * settings: the certificate callback in all of them, and in the three plain HTTP methods also the
 * TLS versions and a connection limit of 512. So whichever call ran last decides these settings
 * for every later request in the process.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net;
using System.IO;
using System.Web;
using System.Web.Services.Description;
using Microsoft.CSharp;

using System.CodeDom.Compiler;
using System.Reflection;

using System.CodeDom;
namespace CoreLib_ExtraBAL
{
    /// <summary>
    /// 访问外部系统用的方法类
    /// </summary>
    public static class ESHttpHelper
    {
        /// <summary>
        /// 访问http get/post请求
        /// </summary>
        /// <param name="url"></param>
        /// <param name="queryParam"></param>
        /// <param name="body"></param>
        /// <param name="headers"></param>
        /// <param name="type"></param>
        /// <param name="keepAlive"></param>
        /// <returns></returns>
        public static string Call(string url, string queryParam,string body,Dictionary<string,string> headers,string type = "post",bool keepAlive=true)
        {
            // Declared outside the try so the finally block can close them even when creating or
            // sending the request fails.
            HttpWebRequest request = null;
            HttpWebResponse response = null;
            try
            {
                // The separator depends on whether the URL already has a query. For example,
                // "a/b?x=1" plus "y=2" gives "a/b?x=1&y=2", and "a/b" plus "y=2" gives "a/b?y=2".
                if (!string.IsNullOrEmpty(queryParam))
                {
                    url = url + (url.Contains("?") ? "&" : "?") + queryParam;
                }

                // This callback is global to the AppDomain, so it governs certificate checks for
                // every later HttpWebRequest, not just this one.
                ServicePointManager.ServerCertificateValidationCallback = new System.Net.Security.RemoteCertificateValidationCallback(CheckValidationResult);  
                // Allows TLS 1.0, 1.1 and 1.2 for all later connections in the process.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                // Raises the process-wide limit on concurrent connections per host.
                ServicePointManager.DefaultConnectionLimit = 512;
                Encoding encoding = Encoding.UTF8;
                request = (HttpWebRequest)WebRequest.Create(url);
                //请求可能的回应形式
                request.Accept = "text/html,application/json,application/xhtml+xml,*/*";
                // The method name is compared case-insensitively. GET gets a form-urlencoded
                // content type and sends no body; any other method gets application/json. A
                // Content-Type entry in headers can override either below.
                if (type.ToUpper()=="GET")
                {
                    request.ContentType = "application/x-www-form-urlencoded;charset=UTF-8";
                }
                else
                {
                    request.ContentType = "application/json";
                }
                // Any method name passes through uppercased, so "put" or "delete" are sent as PUT
                // or DELETE.
                request.Method = type.ToUpper().ToString();
                // Ten minutes, in milliseconds: 10 × 60 × 1000 = 600000.
                request.Timeout = 10 * 60 * 1000;
                request.KeepAlive = keepAlive;
                //headers处理
                if (headers != null && headers.Count > 0)
                {
                    // Keys are matched case-insensitively. Content-Type and Host are restricted
                    // headers on HttpWebRequest, so they are set through properties instead of
                    // Headers.Add.
                    foreach (string hString in headers.Keys)
                    {
                        if (hString.ToLower() == "contenttype" || hString.ToLower()=="content-type")
                        {
                            request.ContentType = headers[hString];
                        }
                        else if (hString.ToLower() == "host")
                        {
                            request.Host = headers[hString];
                        }
                        else
                        {
                            request.Headers.Add(hString, headers[hString]);
                        }
                    }
                }


                // Every non-GET method writes the body as UTF-8. ContentLength must be set before
                // GetRequestStream is called. A null body makes GetBytes throw
                // ArgumentNullException.
                if (type.ToUpper() != "GET")
                {
                    byte[] buffer = encoding.GetBytes(body);
                    request.ContentLength = buffer.Length;
                    request.GetRequestStream().Write(buffer, 0, buffer.Length);//返回 Stream 用于写入请求数据的 System.IO.Stream。
                }
                // GetResponse throws WebException for error status codes, so those reach the
                // caller as exceptions rather than as returned text.
                response = (HttpWebResponse)request.GetResponse();
                // The body is decoded as UTF-8 whatever charset the server declares.
                using (var str = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    string resultContent = str.ReadToEnd();
                    return resultContent;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Close releases the response, then Abort ends any connection still held by the
                // request. Errors during cleanup are swallowed so they cannot replace the returned
                // value or the exception already in flight.
                try
                {
                    if (response != null)
                    {
                        response.Close();
                    }
                    if (request != null)
                    {
                        request.Abort();
                    }
                    response = null;
                    request = null;
                }
                catch { }
            }
        }


        /// <summary>
        /// 上传文件--以二进制流的形式
        /// </summary>
        /// <param name="url"></param>
        /// <param name="filePath"></param>
        /// <param name="fileFieldName"></param>
        /// <param name="headers"></param>
        /// <param name="additionalParams"></param>
        /// <returns></returns>
        public static string UploadFile(string url, string filePath, string fileFieldName = "file", Dictionary<string, string> headers = null, Dictionary<string, string> additionalParams = null)
        {
            HttpWebRequest request = null;
            try
            {
                // 配置SSL/TLS
                ServicePointManager.ServerCertificateValidationCallback = new System.Net.Security.RemoteCertificateValidationCallback(CheckValidationResult_upload);
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // The same process-wide certificate, TLS and connection-limit settings as in Call
                // are replaced here.
                ServicePointManager.DefaultConnectionLimit = 512;

                // 检查文件是否存在
                if (!File.Exists(filePath))
                {
                    // Checked before the request is created, so a missing file fails without any
                    // network traffic.
                    throw new FileNotFoundException("文件不存在", filePath);
                }

                // 生成boundary
                var boundary = "----WebKitFormBoundary" + DateTime.Now.Ticks.ToString("x");

                // 创建请求
                request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = "POST";
                // The boundary is made from the current tick count in hex and separates every part
                // of the body.
                request.ContentType = string.Format("multipart/form-data; boundary={0}", boundary);
                request.Timeout = 10 * 60 * 1000;
                request.KeepAlive = true;

                // 添加headers
                if (headers != null)
                {
                    // Assigning through the indexer overwrites any earlier value for the same key.
                    // The header names are used as given.
                    foreach (var header in headers)
                    {
                        if (header.Key.Equals("Authorization", StringComparison.OrdinalIgnoreCase))
                        {
                            request.Headers["Authorization"] = header.Value;
                        }
                        else
                        {
                            request.Headers[header.Key] = header.Value;
                        }
                    }
                }

                // The body is written in this order: each extra form field, the file part header,
                // the file bytes, then the closing boundary. Disposing the stream at the end of
                // the using block completes the body before GetResponse.
                using (var requestStream = request.GetRequestStream())
                {
                    // 写入额外的表单参数
                    var encoding = Encoding.UTF8;
                    if (additionalParams != null)
                    {
                        foreach (var param in additionalParams)
                        {
                            // Each field part is "--boundary", CRLF, a Content-Disposition line
                            // naming the field, an empty line, the value and CRLF. Keys and values
                            // are inserted as they are.
                            var paramString = string.Format(
                                "--{0}\r\nContent-Disposition: form-data; name=\"{1}\"\r\n\r\n{2}\r\n",
                                boundary,
                                param.Key,
                                param.Value
                            );
                            var paramBytes = encoding.GetBytes(paramString);
                            requestStream.Write(paramBytes, 0, paramBytes.Length);
                        }
                    }

                    // 写入文件部分
                    var fileName = Path.GetFileName(filePath);
                    // The file part always declares application/octet-stream, whatever the file
                    // type. The empty line ends the part headers, so the raw file bytes follow
                    // directly.
                    var fileHeader = string.Format(
                        "--{0}\r\nContent-Disposition: form-data; name=\"{1}\"; filename=\"{2}\"\r\nContent-Type: application/octet-stream\r\n\r\n",
                        boundary,
                        fileFieldName,
                        fileName
                    );
                    var fileHeaderBytes = encoding.GetBytes(fileHeader);
                    requestStream.Write(fileHeaderBytes, 0, fileHeaderBytes.Length);

                    // 写入文件内容
                    var buffer = new byte[4096];
                    var bytesRead = 0;
                    using (var fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                    {
                        // The file is copied in 4096-byte chunks. The last read may return fewer
                        // bytes, so bytesRead, not the buffer size, is used as the count.
                        while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            requestStream.Write(buffer, 0, bytesRead);
                        }
                    }

                    // 写入最后的boundary
                    var footer = string.Format("\r\n--{0}--\r\n", boundary);
                    // The leading CRLF ends the file data, and "--boundary--" closes the multipart
                    // body.
                    var footerBytes = encoding.GetBytes(footer);
                    requestStream.Write(footerBytes, 0, footerBytes.Length);
                }

                // 获取响应
                using (var response = (HttpWebResponse)request.GetResponse())
                using (var responseStream = response.GetResponseStream())
                using (var reader = new StreamReader(responseStream, Encoding.UTF8))
                {
                    string result = reader.ReadToEnd();
                    // Error statuses already throw inside GetResponse, so this check only sees
                    // other success codes such as 201 or 204. Those are turned into an exception
                    // carrying the code and the body.
                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        return result;
                    }
                    else
                    {
                        throw new Exception(string.Format("response.StatusCode:{0},msg:{1}", ((int)response.StatusCode).ToString(), result));
                    }
                }
            }
            catch (WebException ex)
            {
                // A protocol error carries the server's response, and its status and body become
                // the message, such as "response.StatusCode:500,msg:...". Timeouts and connection
                // failures have no response and are rethrown unchanged.
                if (ex.Response != null)
                {
                    using (var response = (HttpWebResponse)ex.Response)
                    using (var stream = response.GetResponseStream())
                    using (var reader = new StreamReader(stream))
                    {
                        throw new Exception(string.Format("response.StatusCode:{0},msg:{1}", ((int)response.StatusCode).ToString(), reader.ReadToEnd()));
                    }
                }
                // A bare throw keeps the original WebException and its stack trace.
                throw;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The response is disposed by its using block, so only the request needs aborting
                // here.
                try
                {
                    if (request != null)
                    {
                        request.Abort();
                    }
                    request = null;
                }
                catch { }
            }
        }


        /// <summary>
        /// 动态调用webService接口
        /// </summary>
        /// <param name="url"></param>
        /// <param name="methodname"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public static object InvokeWebService(string url, string methodname, object[] args,ref string stepMsg)
        {
            // An empty class name makes the other overload take the class name from the URL.
            return InvokeWebService(url, "", methodname, args,ref stepMsg);
        }
        /// <summary>
        /// 动态调用webService接口
        /// </summary>
        /// <param name="url">wdsl地址</param>
        /// <param name="classname"> 指定类名，如果类名为""，就取url路径中的类名</param>
        /// <param name="methodname">方法名</param>
        /// <param name="args">参数</param>
        /// <returns></returns>
        public static object InvokeWebService(string url, string classname, string methodname, object[] args,ref string stepMsg)
        {
            // stepMsg is a progress trail that the caller receives by ref. Each finished stage
            // appends a marker, so after an exception the last marker shows how far the call got.
            // For example, "step:1|2|2.1|3|" means the WSDL read at stage 4 did not complete.
            stepMsg = "step:";
            // The generated proxy classes are placed in this namespace, and it is joined with the
            // class name again when the type is looked up.
            string @namespace = "EnterpriseServerBase.WebService.DynamicWebCalling";
            if (string.IsNullOrEmpty(classname))
            {
                // For example, a URL ending in "/Service1.asmx" gives "Service1".
                classname = getclassname(url);
            }
            try
            {
                stepMsg = stepMsg + "1|";
                // Only the certificate callback is set here; TLS versions stay as an earlier call
                // left them.
                ServicePointManager.ServerCertificateValidationCallback = new System.Net.Security.RemoteCertificateValidationCallback(CheckValidationResult_WS);
                stepMsg = stepMsg + "2|";
                WebClient  web = new WebClient();
                stepMsg = stepMsg + "2.1|";
                web.Headers.Add("Content-Type", "text/xml");
                stepMsg = stepMsg + "3|";
                // "?wsdl" is always appended, so url should be the service endpoint without its
                // own query.
                Stream stream = web.OpenRead(url + "?wsdl");
                stepMsg = stepMsg + "4|";
                ServiceDescription sd = ServiceDescription.Read(stream);
                stepMsg = stepMsg + "5|";
                ServiceDescriptionImporter sdi = new ServiceDescriptionImporter();
                stepMsg = stepMsg + "6|";
                // Registers the parsed description with the importer, with an empty application
                // setting name and base URL.
                sdi.AddServiceDescription(sd, "", "");
                stepMsg = stepMsg + "7|";
                CodeNamespace cn = new CodeNamespace(@namespace);
                stepMsg = stepMsg + "8|";
                //生成客户端代理类代码
                CodeCompileUnit ccu = new CodeCompileUnit();
                ccu.Namespaces.Add(cn);
                // Import fills cn with the CodeDOM for proxy classes built from the WSDL's
                // bindings.
                sdi.Import(cn, ccu);

                CSharpCodeProvider icc = new CSharpCodeProvider();
                ICodeCompiler objICodeCompiler = icc.CreateCompiler();
                stepMsg = stepMsg + "9|";

                //设定编译参数  
                CompilerParameters cps = new CompilerParameters();
                cps.GenerateExecutable = false;
                // The proxy is compiled into an in-memory library. The referenced assemblies are
                // what generated SOAP proxy code normally needs: System.Web.Services for the
                // client base class, System.Xml for serialization attributes, and System.Data for
                // DataSet-typed messages.
                cps.GenerateInMemory = true;
                cps.ReferencedAssemblies.Add("System.dll");
                cps.ReferencedAssemblies.Add("System.XML.dll");
                cps.ReferencedAssemblies.Add("System.Web.Services.dll");
                cps.ReferencedAssemblies.Add("System.Data.dll");
                stepMsg = stepMsg + "a|";

                //编译代理类  
                CompilerResults cr = objICodeCompiler.CompileAssemblyFromDom(cps, ccu);
                // Every compiler error is written on its own line into the exception message.
                // stepMsg then ends at "a|".
                if (true == cr.Errors.HasErrors)
                {
                    //编译错误  
                    //错误日志 
                    System.Text.StringBuilder sb = new System.Text.StringBuilder();
                    foreach (CompilerError ce in cr.Errors)
                    {
                        sb.Append(ce.ToString());
                        sb.Append(Environment.NewLine);
                    }
                    //异常  
                    throw new Exception(sb.ToString());
                }
                stepMsg = stepMsg + "b|";
                //生成代理实例，并调用方法  
                System.Reflection.Assembly assembly = cr.CompiledAssembly;
                // throwOnError and ignoreCase are both true. The class name therefore matches
                // regardless of case, and a missing class throws TypeLoadException instead of
                // returning null.
                Type t = assembly.GetType(@namespace + "." + classname, true, true);
                object obj = Activator.CreateInstance(t);
                // GetMethod searches public methods by exact name. A name with overloads throws
                // AmbiguousMatchException.
                MethodInfo mi = t.GetMethod(methodname);
                if (mi == null)
                {
                    throw new Exception("method name not found.");
                }
                stepMsg = stepMsg + "c|";
                // args must match the proxy method's parameters in count and type. The result is
                // whatever the proxy method returns, boxed as object.
                object aa =  mi.Invoke(obj, args);
                stepMsg = stepMsg + "d|";
                return aa;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// 通过wsdladdress获取一个类名
        /// http://10.1.1.52:50100/Service1.asmx?wsdl => Service1
        /// </summary>
        /// <param name="wsdladdress"></param>
        /// <returns></returns>
        private static string getclassname(string wsdladdress)
        {
            // For example, a URL ending in "/Service1.asmx?wsdl" gives the last segment
            // "Service1.asmx?wsdl", and the text before its first '.' is "Service1". A last
            // segment without a '.', such as "Svc?wsdl", is returned whole.
            string s1 = wsdladdress;
            string[] arr,arr_item;

            //可能有自定义服务名，例如"http://10.1.1.52:50100/Service1.asmx?wsdl"
            arr = s1.Split('/');
            string strTem = arr[arr.Length - 1];//"Service1.asmx?wsdl"
            arr_item = strTem.Split('.');
            return arr_item[0];//"Service1"
        }

        /// <summary>
        /// Http下载文件
        /// </summary>
        /// <param name="url"></param>
        /// <param name="savePath"></param>
        /// <param name="defaultExt"></param>
        /// <returns></returns>
        public static string DownloadFile(string url, string savePath, string defaultExt = ".png")
        {
            HttpWebRequest request = null;
            HttpWebResponse response = null;

            try
            {
                // The same process-wide settings as in Call are replaced before the download.
                ServicePointManager.ServerCertificateValidationCallback = new System.Net.Security.RemoteCertificateValidationCallback(CheckValidationResult_DownloadFile);
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                ServicePointManager.DefaultConnectionLimit = 512;
                Encoding encoding = Encoding.UTF8;
                request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = "GET";
                request.Timeout = 10 * 60 * 1000;
                request.KeepAlive = true;

                // The response is obtained before the file name is chosen because its headers
                // decide the extension.
                response = (HttpWebResponse)request.GetResponse();
                string extName = "";
                // The extension comes from the first source that yields one: the file name in
                // Content-Disposition, then the Content-Type, then the URL text after the last
                // '/', then defaultExt. A missing header, an unparsable header or an empty
                // extension throws inside this try, which moves on to the fallback.
                try
                {
                    //根据上传文件时的文件名获取扩展名
                    //Content-Disposition	attachment;fileName=aa_01304671522b4cce821ebc6f8b5f00ed.pdf; name=aa_01304671522b4cce821ebc6f8b5f00ed.pdf; filename="aa_01304671522b4cce821ebc6f8b5f00ed.pdf"
                    var contentDisposition = response.GetResponseHeader("Content-Disposition");
                    if (string.IsNullOrEmpty(contentDisposition))
                    {
                        throw new Exception("Content-Disposition is null.");
                    }
                    // The ContentDisposition parser throws FormatException for a malformed header,
                    // which also leads to the Content-Type fallback.
                    var cd = new System.Net.Mime.ContentDisposition(contentDisposition);

                    //有可能response.Headers["Content-Disposition"]=attachment;fileName="fn";
                    //或response.Headers["Content-Disposition"]=attachment; fileName="客户端.png"
                    //都提取出来fn
                    extName = Pubfunc.GetFileExtend(cd.FileName, true);
                    if (string.IsNullOrEmpty(extName))
                    {
                        throw new Exception("ext not found.");
                    }
                }
                catch (System.Exception)
                {
                    //根据上传时的类型获取扩展名
                    extName = Pubfunc.GetExtFromContentType(response.ContentType);

                    if (string.IsNullOrEmpty(extName))
                    {
                        //根据url后的附加信息获取
                        var pName = url.Substring(url.LastIndexOf("/"));
                        // pName keeps its leading '/'. A URL with no '/' makes LastIndexOf return
                        // -1 and Substring throw. That exception is outside the inner try, so the
                        // download fails.
                        extName = Pubfunc.GetFileExtend(pName, true);
                    }
                }

                // Used when none of the three sources yields an extension; ".png" unless the
                // caller passes another.
                if (string.IsNullOrEmpty(extName))
                {
                    extName = defaultExt;
                }

                // The saved name is the RandomNo result followed by the extension; the server's
                // file name is not kept.
                var saveName = Pubfunc.RandomNo() + extName;
                var savePath2 = Path.Combine(savePath, saveName);
                using (Stream responseStream = response.GetResponseStream())
                {
                    //create a file to save the http file

                    using (var fileStream = new FileStream(savePath2, FileMode.Create, FileAccess.Write))
                    {
                        // FileMode.Create overwrites any existing file with the same name. The
                        // body is copied in 1024-byte chunks, writing only the count each read
                        // returns.
                        byte[] buffer = new byte[1024];
                        int count = 0;
                        while ((count = responseStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            fileStream.Write(buffer, 0, count);
                        }
                        fileStream.Close();
                    }
                    responseStream.Close();
                }
                // Returns the full path of the saved file, not just its name.
                return savePath2;
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            finally
            {
                try
                {
                    if (response != null)
                    {
                        response.Close();
                    }
                    if (request != null)
                    {
                        request.Abort();
                    }
                    response = null;
                    request = null;
                }
                catch { }
            }
        }

        //校验服务器证书
        private static bool CheckValidationResult(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            // Accepts a server certificate only when there are no SSL policy errors, so an
            // untrusted chain or a host-name mismatch fails the request.
            return errors == System.Net.Security.SslPolicyErrors.None;
        }

        //校验服务器证书
        private static bool CheckValidationResult_upload(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            // Same rule, installed by UploadFile.
            return errors == System.Net.Security.SslPolicyErrors.None;
        }
        //校验服务器证书
        private static bool CheckValidationResult_WS(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            // Same rule, installed by InvokeWebService for the WSDL download and any later request
            // in the process.
            return errors == System.Net.Security.SslPolicyErrors.None;
        }

        //校验服务器证书
        private static bool CheckValidationResult_DownloadFile(object sender, System.Security.Cryptography.X509Certificates.X509Certificate certificate, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            // Same rule, installed by DownloadFile.
            return errors == System.Net.Security.SslPolicyErrors.None;
        }
    }
}
