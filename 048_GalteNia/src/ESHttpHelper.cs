/*
 * Sends HTTP requests and hands back what the server returns: a JSON-oriented call with an
 * optional query string and headers, a multipart file upload, a SOAP call made by compiling a
 * proxy from the service's WSDL at run time, and a download saved under a generated file name.
 * Each public method first writes process-wide ServicePointManager settings (the certificate
 * callback, and in most methods the TLS versions and connection limit), so these settings stay in
 * force for every later request in the process. The methods share no fields. The short
 * InvokeWebService overload passes an empty class name to the long one, which then calls
 * GetWsClassName. Exceptions are passed back to the caller, and UploadFile turns HTTP error
 * replies into an exception whose message is "status|body".
 */
using Microsoft.CSharp;
using System;
using System.Collections.Generic;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.IO;
using System.Net;
using System.Net.Mime;
using System.Net.Security;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web.Services.Description;
using System.Windows.Forms;
using System.Xml;

public static class ESHttpHelper
{
    /// <summary>
    /// 调用接口
    /// </summary>
    /// <param name="url">要调用的url</param>
    /// <param name="queryParam">url上的参数，即追加在url上的参数，会自动判断url中是否存在?号，如果有则在后面追加，没有则添加上问号然后追加，传递null则表示不追加</param>
    /// <param name="body">请求体的内容</param>
    /// <param name="headers">自定义请求头，比如：Authorization等</param>
    /// <param name="type">get、post等</param>
    /// <returns>返回的报文body内容</returns>
    /// <param name="keepAlive">是否保持长连接</param>
    public static string Call(string url, string queryParam, string body, Dictionary<string, string> headers, string type = "post", bool keepAlive=true)
    {
        // Declared outside the try so the finally block can close the response and abort the
        // request on both the success path and the failure path.
        HttpWebRequest request = null;
        HttpWebResponse response = null;
        RemoteCertificateValidationCallback cbValidator = null;
        try
        {
            if(!string.IsNullOrEmpty(queryParam))
            url = url + (url.Contains("?") ? "&" : "?") + queryParam;
           
            if (cbValidator == null)
            {
                // The callback accepts a server certificate only when SslPolicyErrors is None. It
                // is stored in the static ServicePointManager, so it applies to every later HTTPS
                // request in the AppDomain, not just this one.
                cbValidator = new RemoteCertificateValidationCallback(delegate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) { return sslPolicyErrors == SslPolicyErrors.None; });
            }
            ServicePointManager.ServerCertificateValidationCallback = cbValidator;
            // The flags are OR-ed together, enabling TLS 1.0, 1.1 and 1.2 for connections opened
            // after this point.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            ServicePointManager.DefaultConnectionLimit = 512;

            Encoding encoding = Encoding.UTF8;
            // The "as" cast gives null for a non-HTTP scheme, and the next line then throws
            // NullReferenceException, so url must be http or https.
            request = WebRequest.Create(url) as HttpWebRequest;

            request.Accept = "application/json";
            // ToUpper makes the check case-insensitive, so "post" matches. Every method other than
            // POST, including PUT, gets form-urlencoded unless a header below overrides it.
            request.ContentType = type.ToUpper() == "POST" ? "application/json;charset=utf-8" : "application/x-www-form-urlencoded";
            request.Method = type.ToUpper();
            // 600000 ms is ten minutes, and it covers both getting the request stream and getting
            // the response.
            request.Timeout = 600000;
            request.KeepAlive = keepAlive;

            //添加自定义头部
            if (headers != null && headers.Count > 0)
            {
                foreach (var key in headers.Keys)
                {
                    // Content-Type and Host are restricted on HttpWebRequest and cannot go through
                    // Headers.Add, so they are routed to the matching properties. Any other
                    // restricted name, such as Accept, makes Headers.Add throw ArgumentException.
                    if (key.ToLower() == "content-type" || key.ToLower() == "contenttype")
                    {
                        request.ContentType = headers[key];
                    }
                    else if (key.ToLower() == "host")
                    {
                        request.Host = headers[key];
                    }
                    else
                        request.Headers.Add(key, headers[key]);
                }
            }
            // A body is sent for every method except GET, including DELETE. A null body makes
            // Encoding.GetBytes throw ArgumentNullException.
            if ((type.ToUpper()) != "GET")
            {
                byte[] buffer = encoding.GetBytes(body);
                // ContentLength is the UTF-8 byte count, not the character count. For example, the
                // body "é" is one character but 2 bytes.
                request.ContentLength = buffer.Length;
                request.GetRequestStream().Write(buffer, 0, buffer.Length);
            }

            // GetResponse throws WebException for 4xx and 5xx statuses. An error body is therefore
            // never returned from here; it surfaces as that exception through the catch below.
            response = (HttpWebResponse)request.GetResponse();
            string result;
            // The body is always decoded as UTF-8, whatever charset the response headers declare.
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                result = reader.ReadToEnd();
            }
            return result;
        }
        catch (Exception ex)
        {
            throw ex;
        }
        finally
        {
            // Cleanup runs inside its own try with an empty catch, so a failure in Close or Abort
            // cannot replace the returned result or the exception already in flight.
            try
            {
                if (response != null)
                {
                    response.Close();
                    response = null;
                }
                if (request != null)
                {
                    request.Abort();
                    request = null;
                }
            }
            catch { }
        }
    }


    /// <summary>
    /// 单文件上传（直接把文件追加到终stream中，效率较高）
    /// </summary>
    /// <param name="url">网络地址//URI地址</param>
    /// <param name="filePath">上传文件绝对路径</param>
    /// <param name="additionalParams">追加的参数，类似于Form表单提交的参数</param>
    /// <param name="headers">要追加的请求头，比如：Authorization等</param>
    /// <returns>返回的字符串</returns>
    public static string UploadFile(string url, string filePath, string fileFieldName= "file",Dictionary<string,string> headers=null, Dictionary<string, string> additionalParams=null)
    {
        //请求对象
        HttpWebRequest request = null;

        //分隔符
        string boundary = "----------" + DateTime.Now.Ticks.ToString("x");

        RemoteCertificateValidationCallback cbValidator = null;

        try
        {
            if (cbValidator == null)
            {
                cbValidator = new RemoteCertificateValidationCallback(delegate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) { return sslPolicyErrors == SslPolicyErrors.None; });
            }
            ServicePointManager.ServerCertificateValidationCallback = cbValidator;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            ServicePointManager.DefaultConnectionLimit = 512;

            //判断文件是否存在
            if (!File.Exists(filePath))
            {
                // The check runs before any request is created, so a missing file fails with
                // FileNotFoundException without any network traffic.
                throw new FileNotFoundException("指定路径文件不存在", filePath);
            }

            //文件的远程链接位置
            request = WebRequest.Create(url) as HttpWebRequest;
            request.Method = "POST";
            // The boundary in this header must match the delimiters written into the body. Each
            // part opens with "--" plus the boundary, and the body ends with "--" plus the
            // boundary plus "--".
            request.ContentType = string.Format("multipart/form-data; boundary={0}", boundary);
            request.Timeout = 600000;
            request.KeepAlive = true;
            //添加自定义头部
            if (headers != null)
            {
                foreach (var item in headers)
                {
                    // Any casing of "authorization" is stored as "Authorization". The indexer
                    // replaces an existing value instead of appending one, and restricted names
                    // throw ArgumentException.
                    if (item.Key.Equals("authorization", StringComparison.OrdinalIgnoreCase))
                    {
                        request.Headers["Authorization"] = item.Value;
                    }
                    else
                        request.Headers[item.Key] = item.Value;
                }
            }

            // Parts are written in a fixed order: form fields, then the file part header, the file
            // bytes, and the closing delimiter. Disposing the stream ends the body before
            // GetResponse is called.
            using (Stream requestStream = request.GetRequestStream())
            {
                Encoding encoding = Encoding.UTF8;
                if (additionalParams != null)
                {
                    foreach (var item in additionalParams)
                    {
                        // Example with key "id" and value "5": the part is "--" + boundary, CRLF,
                        // Content-Disposition with name="id", a blank line, then "5" and CRLF.
                        string s = string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"\r\n\r\n{2}\r\n", boundary, item.Key, item.Value);
                        var buffer=encoding.GetBytes(s);
                        requestStream.Write(buffer, 0, buffer.Length);
                    }
                }

                string fileName = Path.GetFileName(filePath);
                // The file is copied in 4096-byte chunks. A 10000-byte file takes reads of 4096,
                // 4096 and 1808 bytes, and the next read returns 0, which ends the loop.
                byte[] fileBuffer = new byte[4096];

                //第一部分的头信息
                string start = string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"; filename=\"{2}\"\r\nContent-Type: application/octet-stream\r\n\r\n", boundary, fileFieldName, fileName);
                byte[] startBytes = encoding.GetBytes(start);
                requestStream.Write(startBytes, 0, startBytes.Length);

                using (FileStream fileStream = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                {
                    int bytesRead;
                    while ((bytesRead = fileStream.Read(fileBuffer, 0, 4096)) > 0)
                    {
                        requestStream.Write(fileBuffer, 0, bytesRead);
                    }
                }

                //请求流的结尾，用来表示请求结束
                byte[] boundaryBytes = encoding.GetBytes(string.Format("\r\n--{0}--\r\n", boundary));
                // The leading CRLF ends the file content, and the trailing "--" marks the last
                // part of the multipart body.
                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length);
            }

            //获取返回信息读取对象，对返回的字符进行读取
            using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
            {
                using (Stream responseStream = response.GetResponseStream())
                {
                    string result;
                    using (StreamReader streamReader = new StreamReader(responseStream, Encoding.UTF8))
                    {
                        result = streamReader.ReadToEnd();
                    }

                    // Error statuses already throw inside GetResponse, so only non-error statuses
                    // reach this check. Anything other than 200, such as 201, still raises an
                    // exception with the message "201|body".
                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        return result;
                    }
                    else
                    {
                        throw new Exception(string.Format("{0}|{1}", ((int)response.StatusCode).ToString(), result));
                    }
                }
            }
        }
        catch (WebException wex)
        {
            // A WebException that carries a response (an HTTP error status) becomes an Exception
            // with a message such as "404|body". One without a response, such as a DNS failure or
            // a timeout, is rethrown unchanged.
            if (wex.Response != null)
            {
                using (HttpWebResponse httpResponse = (HttpWebResponse)wex.Response)
                {
                    using (Stream errorStream = httpResponse.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(errorStream))
                        {
                            throw new Exception(string.Format("{0}|{1}", ((int)httpResponse.StatusCode).ToString(), sr.ReadToEnd()));
                        }
                    }
                }
            }
            else
            {
                throw;
            }
        }
        catch (Exception ex)
        {
            // The "status|body" exception thrown inside the try block also lands here and is
            // rethrown. Exceptions thrown from the WebException handler do not pass through this
            // block.
            throw ex;
        }
        finally
        {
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
    /// 调用服务
    /// </summary>
    /// <param name="url">服务地址，例如http://localhost:8080/WS/AppWebService.asmx</param>
    /// <param name="methodname">方法名称</param>
    /// <param name="args">参数列表</param>
    /// <param name="stepMsg">执行步骤信息</param>
    /// <returns></returns>
    public static object InvokeWebService(string url, string methodname, object[] args, ref string stepMsg)
    {
        // The empty class name makes the long overload work out the class name from the last
        // segment of url.
        return InvokeWebService(url, "", methodname, args,ref stepMsg);
    }


    /// <summary>
    /// 调用服务
    /// </summary>
    /// <param name="url">服务地址，例如http://localhost:8080/WS/AppWebService.asmx</param>
    /// <param name="classname">类名称，如果为空则自动获取地址最后一段中“.”之前的字符串，如果此处写了名称则以此为准</param>
    /// <param name="methodname">方法名称</param>
    /// <param name="args">参数列表</param>
    /// <param name="stepMsg">执行步骤信息</param>
    /// <returns></returns>
    public static object InvokeWebService(string url, string classname, string methodname, object[] args,ref string stepMsg)
    {
        // stepMsg is a ref parameter, so the caller sees each appended marker right away. After an
        // exception, it shows the last step that was reached.
        stepMsg = "";
        // The generated proxy types are put in this namespace, and the type lookup below adds it
        // as a prefix to classname.
        const string @namespace = "JalveTia";
        if (string.IsNullOrEmpty(classname))
        {
            classname = GetWsClassName(url);
        }
        RemoteCertificateValidationCallback cbValidator = null;
        try
        {
                stepMsg += ("| 开始CreateWebRequest()");
                if (cbValidator == null)
                {
                    cbValidator = new RemoteCertificateValidationCallback(delegate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) { return sslPolicyErrors == SslPolicyErrors.None; });
                }
                // Only the certificate callback is set here. The TLS versions and the connection
                // limit keep whatever values earlier calls to the other methods left.
                ServicePointManager.ServerCertificateValidationCallback = cbValidator;
                stepMsg += ("| 结束CreateWebRequest()");
                WebClient wc = new WebClient();
                stepMsg += (" | 开始1");
                wc.Headers.Add("Content-Type", "application/x-www-form-urlencoded");
                stepMsg += (" | 结束1");
                // The WSDL is fetched by adding "?WSDL" to the service address, so url is expected
                // to be the bare service address.
                Stream stream = wc.OpenRead(url + "?WSDL");
                stepMsg +=("| 开始ServiceDescription.Read(stream)");
                ServiceDescription serviceDescription = ServiceDescription.Read(stream);
                stepMsg +=("| 结束ServiceDescription.Read(stream)");
                ServiceDescriptionImporter serviceDescriptionImporter = new ServiceDescriptionImporter();
                stepMsg +=("| 开始AddServiceDescription");
                serviceDescriptionImporter.AddServiceDescription(serviceDescription, "", "");
                stepMsg +=("| 结束AddServiceDescription");
                CodeNamespace codeNamespace = new CodeNamespace(@namespace);
                stepMsg +=("| 结束CodeNamespace");
                CodeCompileUnit codeCompileUnit = new CodeCompileUnit();
                codeCompileUnit.Namespaces.Add(codeNamespace);
                // Import generates the proxy class code into codeNamespace, which was added to the
                // compile unit just before, so the compile step below picks it up.
                serviceDescriptionImporter.Import(codeNamespace, codeCompileUnit);
                Microsoft.CSharp.CSharpCodeProvider codeProvider = new Microsoft.CSharp.CSharpCodeProvider();
                ICodeCompiler compiler = codeProvider.CreateCompiler();
                stepMsg +=("|结束ICodeCompiler");
                CompilerParameters compilerParameters = new CompilerParameters();
                compilerParameters.GenerateExecutable = false;
                // The assembly is built in memory and loaded into the current AppDomain. Each call
                // compiles and loads a new assembly; nothing is cached between calls.
                compilerParameters.GenerateInMemory = true;
                // These references cover what the generated proxy uses, such as
                // SoapHttpClientProtocol from System.Web.Services.
                compilerParameters.ReferencedAssemblies.Add("System.dll");
                compilerParameters.ReferencedAssemblies.Add("System.Xml.dll");
                compilerParameters.ReferencedAssemblies.Add("System.Web.Services.dll");
                compilerParameters.ReferencedAssemblies.Add("System.Data.dll");
                stepMsg +=("|开始CompileAssemblyFromDom");
                CompilerResults results = compiler.CompileAssemblyFromDom(compilerParameters, codeCompileUnit);
                // Every compiler error is joined into one exception message, one error per line.
                if (results.Errors.HasErrors)
                {
                    StringBuilder sb = new StringBuilder();
                    foreach (CompilerError compilerErr in results.Errors)
                    {
                        sb.Append(compilerErr.ToString());
                        sb.Append(Environment.NewLine);
                    }
                    throw new Exception(sb.ToString());
                }
                stepMsg +=("|结束CompileAssemblyFromDom");

                Assembly assembly = results.CompiledAssembly;
                // With throwOnError and ignoreCase both true, classname is matched without regard
                // to case. A missing type throws TypeLoadException instead of returning null.
                Type type = assembly.GetType(@namespace + "." + classname, true, true);
                object obj = Activator.CreateInstance(type);

                // The method name must match exactly, including case. If several public methods
                // share the name, GetMethod throws AmbiguousMatchException.
                MethodInfo mi = type.GetMethod(methodname);
                if (mi != null)
                {
                    stepMsg +=("|开始mi.Invoke");
                    // args must match the method's parameters in count and type. An exception
                    // raised by the remote call arrives wrapped in TargetInvocationException.
                    object result = mi.Invoke(obj, args);
                    stepMsg +=("|结束mi.Invoke");
                    return result;
                }
                else
                {
                    throw new Exception("指定的类名称不存在");
                }
            
        }
        catch (Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// 获取名称
    /// </summary>
    /// <param name="wsUrl"></param>
    /// <returns></returns>
    private static string GetWsClassName(string wsUrl)
    {
        string[] parts = wsUrl.Split('/');
        string[] pps = parts[parts.Length - 1].Split('.');
        return pps[0];
    }

    /// <summary>
    /// 下载文件
    /// </summary>
    /// <param name="url">http请求路径</param>
    /// <param name="savePath">保存路径</param>
    /// <param name="defaultExt">如果没有获取到扩展名，默认采用的扩展名</param>
    /// <returns>保存后的文件完整路径</returns>
    public static string DownloadFile(string url, string savePath, string  defaultExt=".png")
    {
        //请求对象
        HttpWebRequest request = null;
        //回传对象
        HttpWebResponse response = null;
        RemoteCertificateValidationCallback cbValidator = null;
        try
        {
            if (cbValidator == null)
            {
                cbValidator = new RemoteCertificateValidationCallback(delegate(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) { return sslPolicyErrors == SslPolicyErrors.None; });
            }
            ServicePointManager.ServerCertificateValidationCallback = cbValidator;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            ServicePointManager.DefaultConnectionLimit = 512;

            request = WebRequest.Create(url) as HttpWebRequest;

            // A plain GET with no custom headers. Error statuses throw in GetResponse before any
            // file is created.
            request.Method = "GET";
            request.Timeout = 600000;
            request.KeepAlive = true;

            response = (HttpWebResponse)request.GetResponse();
            string extName = "";
            // The file extension is worked out in order: from the Content-Disposition file name,
            // then from the content type, then from the url, and finally from defaultExt. Throwing
            // inside this try is how the code jumps to the next source.
            try
            {
                string fileName = response.GetResponseHeader("Content-Disposition");
                if (fileName == null || fileName == "")
                    throw new Exception("");
                // For a header such as attachment; filename="a.pdf", FileName is "a.pdf". A
                // malformed header throws FormatException, which is caught below like the other
                // fallbacks.
                System.Net.Mime.ContentDisposition contentDisposition = new System.Net.Mime.ContentDisposition(fileName);
                extName = Pubfunc.GetFileExtend(contentDisposition.FileName, true);
                if (string.IsNullOrEmpty(extName))
                    throw new Exception("");
            }
            catch (Exception)
            {
                //如果解析不到扩展名则采用与服务器匹配内容类型或者截取请求地址的模式
                extName = Pubfunc.GetExtFromContentType(response.ContentType);
                if (string.IsNullOrEmpty(extName))
                {
                    extName = url.Substring(url.LastIndexOf("."));
                    extName = Pubfunc.GetFileExtend(extName, true);
                }
            }
            if (string.IsNullOrEmpty(extName))
            {
                extName = defaultExt;
            }
            // The server's file name only supplies the extension; the saved name is RandomNo's
            // result plus extName. FileMode.Create overwrites any file that already has that name.
            var finalName = Pubfunc.RandomNo() + extName;
            var fullPath=Path.Combine(savePath, finalName);

            using (Stream rs = response.GetResponseStream())
            {
                using (FileStream fs = new FileStream(fullPath, FileMode.Create, FileAccess.Write))
                {
                    byte[] buffers = new byte[1024];
                    int size = 0;
                    // The response is copied 1024 bytes at a time until Read returns 0, so bodies
                    // of any length, or with no Content-Length, are saved in full.
                    while ((size = rs.Read(buffers, 0, buffers.Length)) > 0)
                    {
                        fs.Write(buffers, 0, size);
                    }
                    fs.Close();
                }
                rs.Close();
            }
            return fullPath;
        }
        catch (Exception ex)
        {
            throw ex;
        }
        finally
        {
            // Same cleanup as in Call: closing or aborting here cannot hide the returned path or
            // the exception being thrown.
            try
            {
                if (response != null)
                {
                    response.Close();
                    response = null;
                }
                if (request != null)
                {
                    request.Abort();
                    request = null;
                }
            }
            catch { }
        }
    }
}
