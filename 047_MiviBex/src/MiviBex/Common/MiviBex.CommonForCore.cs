/*
 * Shared helpers for a larger program: DES encryption and decryption of byte arrays, synchronous
 * HTTP GET and POST calls that return parsed XML or raw text, an equality comparer built from two
 * delegates, a password rating by regular expression, and a generic retry loop. Most HTTP methods
 * share one timeout, read once from configuration by the static constructor. They follow the same
 * shape: build the URL, send, read the whole body, close response resources in finally, log
 * failures and rethrow them, then log the elapsed time. The other classes do not depend on each
 * other and keep no mutable state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Remoting;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;

namespace MiviBex.Common
    {
    public class FileEncDec
        {
        /// <summary>
        /// Uses the provider's default mode and padding (CBC with PKCS7), so output length is the
        /// input length rounded up to the next multiple of 8. A 5-byte input yields 8 bytes, and an
        /// 8-byte input yields 16 because a full padding block is added. Key and IV must each be 8
        /// bytes or the setters throw.
        /// </summary>
        public static byte[] EncryptByDES(byte[] inputBytes, byte[] key, byte[] IV)
            {
            DESCryptoServiceProvider des = new DESCryptoServiceProvider
                {
                Key = key,
                IV = IV
                };
            using (MemoryStream memoryStream = new MemoryStream())
                {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, des.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                    // The inner using must end before ToArray. Disposing the CryptoStream writes
                    // the final padded block into memoryStream, and without that the result would
                    // lack its last block. ToArray still works after the CryptoStream has closed
                    // memoryStream.
                    cryptoStream.Write(inputBytes, 0, inputBytes.Length);
                    }
                return memoryStream.ToArray();
                }
            }

        /// <summary>
        /// Reverses EncryptByDES only with the same key and IV. The decryptor strips the padding,
        /// so the 16 encrypted bytes of an 8-byte plaintext come back as 8.
        /// </summary>
        public static byte[] DecryptByDES(byte[] inputBytes, byte[] key, byte[] iv)
            {
            DESCryptoServiceProvider dsp = new DESCryptoServiceProvider {Key = key, IV = iv};
            using (MemoryStream ms = new MemoryStream(inputBytes))
                {
                using (CryptoStream cs = new CryptoStream(ms, dsp.CreateDecryptor(), CryptoStreamMode.Read))
                    {
                    using (MemoryStream memRead = new MemoryStream())
                        {
                        // CopyTo pulls ciphertext through the decryptor until the source ends, so
                        // memRead then holds the whole plaintext.
                        cs.CopyTo(memRead);
                        return memRead.ToArray();
                        }
                    }
                }
            }
        }
    }

namespace MiviBex.Common
    {
    public class InterfaceCall
        {
        /// <summary>
        /// Timeout in milliseconds used by every HTTP method except the URL-only
        /// GetInterfaceString, which takes its own value in seconds. Only the static constructor
        /// writes it.
        /// </summary>
        private static readonly int TimeOut;

        static InterfaceCall()
            {
            var tStr = ConfigHelper.GetValue("接口超时时间");

            if (!string.IsNullOrEmpty(tStr))
                {
                // The configured value is in seconds, so "5" becomes 5000 ms. A value that fails
                // to parse leaves TimeOut at 0, so it and an explicit "0" both fall back to 8000
                // ms, as does a missing or empty setting.
                Int32.TryParse(tStr, out TimeOut);
                if (TimeOut == 0)
                    {
                    TimeOut = 8000;
                    }
                else
                    {
                    TimeOut = TimeOut * 1000;
                    }
                }
            else
                {
                TimeOut = 8000;
                }
            }

        /// <summary>
        /// Sends a GET to baseurl + route + "?" + params, so params must already be an encoded
        /// query string: baseurl "B", route "R" and params "a=1" give "BR?a=1". The body is read as
        /// UTF-8 and parsed as one XML element, and malformed XML takes the same error path as a
        /// network failure.
        /// </summary>
        public static XElement GetInterfaceData(string baseurl, string route, string @params)
            {
            var sTime = DateTime.Now;
            XElement resultX = null;
            string url = string.Format("{0}{1}?{2}", baseurl, route, @params);

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                // The cast fails for a URL whose scheme is not http or https, and that failure
                // lands in the catch like any other error.
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "GET";
                req.ContentType = "text/html;charset=utf-8";
                req.Timeout = TimeOut;
                // GetResponse blocks until headers arrive or TimeOut elapses, and throws
                // WebException for error status codes, so error bodies are never parsed here.
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, Encoding.UTF8);
                    }
                if (reader != null)
                    {
                    var str = reader.ReadToEnd();
                    resultX = XElement.Parse(str);
                    }
                }
            catch (Exception ex)
                {
                // Any failure (connection, timeout or parse) is logged with the full URL and
                // rethrown as RemotingException carrying the caught exception's InnerException
                // rather than the caught exception itself.
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                // Each resource is null-checked because an exception can leave the later ones
                // unassigned.
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            // Elapsed time is logged only on success, since the catch rethrows before this point.
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultX ?? new XElement("");
            }

        /// <summary>
        /// Same flow as the three-argument overload, but the reply is decoded with the caller's
        /// encoding instead of UTF-8 and a different ContentType header is sent.
        /// </summary>
        public static XElement GetInterfaceData(string baseurl, string route, string @params, Encoding encoding)
            {
            var sTime = DateTime.Now;
            XElement resultX = null;
            string url = string.Format("{0}{1}?{2}", baseurl, route, @params);

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "GET";
                req.ContentType = "text/html;charset=gb2312";
                req.Timeout = TimeOut;
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, encoding);
                    }
                if (reader != null)
                    {
                    var str = reader.ReadToEnd();
                    resultX = XElement.Parse(str);
                    }
                }
            catch (Exception ex)
                {
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultX ?? new XElement("");
            }

        /// <summary>
        /// Form POST: the URL ends in a bare "?" with no query, and params such as "a=1&amp;b=2" is
        /// sent as the UTF-8 request body. The reply is parsed as XML, as in GetInterfaceData.
        /// </summary>
        public static XElement PostInterfaceData(string baseurl, string route, string @params)
            {
            var sTime = DateTime.Now;
            var utf8 = Encoding.UTF8;
            XElement resultX = null;
            string url = string.Format("{0}{1}?", baseurl, route);

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "POST";
                req.ContentType = "application/x-www-form-urlencoded;charset=utf-8";
                req.Timeout = TimeOut;
                var bs = utf8.GetBytes(@params);
                // ContentLength must be the byte count, not the character count: "é=1" is 3
                // characters but 4 UTF-8 bytes.
                req.ContentLength = bs.Length;
                var newStream = req.GetRequestStream();
                newStream.Write(bs, 0, bs.Length);
                // Closing the request stream completes the upload before GetResponse is called.
                newStream.Close();
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, Encoding.UTF8);
                    }
                if (reader != null)
                    {
                    var str = reader.ReadToEnd();
                    resultX = XElement.Parse(str);
                    }
                }
            catch (Exception ex)
                {
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultX ?? new XElement("");
            }

        /// <summary>
        /// Streams the response to the callback in chunks of up to 1024 bytes instead of buffering
        /// it, and returns whatever the callback returned on its last call. It has no catch, so
        /// WebException and timeout errors reach the caller unwrapped and failures are not logged
        /// here.
        /// </summary>
        public static T Post<T>(string baseurl, string route, string @params, Func<byte[], int, T> callback)
            {
            var sTime = DateTime.Now;
            string url = string.Format("{0}{1}?", baseurl, route);
            var req = (HttpWebRequest)WebRequest.Create(url);
            req.Method = "POST";
            req.ContentType = "application/x-www-form-urlencoded;charset=utf-8";
            req.Timeout = TimeOut;

            var utf8 = Encoding.UTF8;
            var bs = utf8.GetBytes(@params);
            req.ContentLength = bs.Length;
            using (var s = req.GetRequestStream())
                {
                s.Write(bs, 0, bs.Length);
                }

            T returnT = default(T);
            using (WebResponse rps = req.GetResponse())
                {
                using (var stream = rps.GetResponseStream())
                    {
                    var buffer = new byte[1024];
                    // Starting at 1 only makes the loop body run at least once.
                    var count = 1;
                    if (callback != null)
                        {
                        // The loop ends after a Read returns 0, but that 0 is still passed to the
                        // callback, so the callback must accept count 0, and its result for that
                        // call is what gets returned. A 2500-byte body might arrive as 1024, 1024,
                        // 452, then 0. The buffer is reused, so the callback must copy any bytes
                        // it keeps. With a null callback nothing is read and default(T) is
                        // returned.
                        while (count > 0)
                            {
                            count = stream.Read(buffer, 0, 1024);
                            returnT = callback(buffer, count);
                            }
                        }
                    }
                }

            var span = (DateTime.Now - sTime);
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return returnT;
            }

        /// <summary>
        /// Same POST as PostInterfaceData, but it returns the raw body text, or "" when no stream
        /// came back. This ContentType carries no charset, though the body is still encoded as
        /// UTF-8.
        /// </summary>
        public static string PostInterfaceString(string baseurl, string route, string @params)
            {
            var sTime = DateTime.Now;
            var utf8 = Encoding.UTF8;
            string resultS = null;
            string url = string.Format("{0}{1}?", baseurl, route);

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "POST";
                req.ContentType = "application/x-www-form-urlencoded";
                req.Timeout = TimeOut;
                var bs = utf8.GetBytes(@params);
                req.ContentLength = bs.Length;
                var newStream = req.GetRequestStream();
                newStream.Write(bs, 0, bs.Length);
                newStream.Close();
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, Encoding.UTF8);
                    }
                if (reader != null)
                    {
                    resultS = reader.ReadToEnd();
                    }
                }
            catch (Exception ex)
                {
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultS ?? "";
            }

        public static string PostInterfaceJson(string baseurl, string route, string @params, string contentType = null)
            {
            var sTime = DateTime.Now;
            var utf8 = Encoding.UTF8;
            string resultS = null;
            // Unlike the other POST methods, the URL gets no "?" at all.
            string url = string.Format("{0}{1}", baseurl, route);

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "POST";
                // "form" in any letter case selects the form content type. Anything else,
                // including null, selects JSON, in which case params should be the serialized JSON
                // text.
                if (!string.IsNullOrEmpty(contentType) && contentType.ToLower() == "form")
                    {
                    req.ContentType = "application/x-www-form-urlencoded";
                    }
                else
                    {
                    req.ContentType = "application/json; charset=utf-8";
                    }
                req.Timeout = TimeOut;
                var bs = utf8.GetBytes(@params);
                req.ContentLength = bs.Length;
                var newStream = req.GetRequestStream();
                newStream.Write(bs, 0, bs.Length);
                newStream.Close();
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, Encoding.UTF8);
                    }
                if (reader != null)
                    {
                    resultS = reader.ReadToEnd();
                    }
                }
            catch (Exception ex)
                {
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultS ?? "";
            }

        /// <summary>
        /// Form POST that also sends optional extra headers and returns the raw body text, or ""
        /// when no stream came back.
        /// </summary>
        public static string PostInterfaceStringForIM(string baseurl, string route, string @params, Dictionary<string, string> headers = null)
            {
            var sTime = DateTime.Now;
            var utf8 = Encoding.UTF8;
            string resultS = null;
            string url = string.Format("{0}{1}", baseurl, route);

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "POST";
                req.ContentType = "application/x-www-form-urlencoded";

                // Ten times the shared timeout: with the 8000 ms default it waits up to 80000 ms.
                req.Timeout = TimeOut * 10;

                // Headers are added before GetRequestStream because HttpWebRequest rejects header
                // changes once the request stream is open.
                if(headers != null)
                    {
                    foreach(var header in headers)
                        {
                        req.Headers.Add(header.Key, header.Value);
                        }
                    }

                var bs = utf8.GetBytes(@params);
                req.ContentLength = bs.Length;

                var newStream = req.GetRequestStream();
                newStream.Write(bs, 0, bs.Length);
                newStream.Close();
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, Encoding.UTF8);
                    }
                if (reader != null)
                    {
                    resultS = reader.ReadToEnd();
                    }
                }
            catch (Exception ex)
                {
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultS ?? "";
            }

        /// <summary>
        /// Returns the raw GET body. A null encoding means UTF-8; otherwise the caller's encoding
        /// decodes the reply.
        /// </summary>
        public static string GetInterfaceString(string baseurl, string route, string @params, Encoding encoding = null)
            {
            var sTime = DateTime.Now;
            string resultS = null;
            string url = string.Format("{0}{1}?{2}", baseurl, route, @params);
            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "GET";
                req.ContentType = "text/html;charset=utf-8";
                req.Timeout = TimeOut;
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null) reader = encoding == null ? new StreamReader(stream, Encoding.UTF8) : new StreamReader(stream, encoding);
                if (reader != null) resultS = reader.ReadToEnd();
                }
            catch (Exception ex)
                {
                LogHelper.Error("调用接口错误: " + url, ex);
                throw new RemotingException("调用接口错误", ex.InnerException);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultS ?? "";
            }

        /// <summary>
        /// Takes a complete URL and a timeout in seconds that ignores TimeOut, so the default 5
        /// gives 5000 ms. Its catch logs the message, source and stack trace and wraps the caught
        /// exception itself, not its InnerException.
        /// </summary>
        public static string GetInterfaceString(string url, int timeOut = 5)
            {
            var sTime = DateTime.Now;
            string resultS = null;

            Stream stream = null;
            StreamReader reader = null;
            WebResponse rps = null;
            try
                {
                var req = (HttpWebRequest)WebRequest.Create(url);
                req.Method = "GET";
                req.ContentType = "text/html;charset=utf-8";
                req.Timeout = timeOut * 1000;
                rps = req.GetResponse();
                stream = rps.GetResponseStream();
                if (stream != null)
                    {
                    reader = new StreamReader(stream, Encoding.UTF8);
                    }
                if (reader != null)
                    {
                    resultS = reader.ReadToEnd();
                    }
                }
            catch (Exception ex)
                {
                var exmsg = string.Format("调用接口错误:{0};\n 错误信息:{1};\n错误来源:{2};\n 堆栈信息:{3}",
                                           url, ex.Message, ex.Source, ex.StackTrace);
                LogHelper.Error(exmsg, ex);
                throw new RemotingException("调用接口错误", ex);
                }
            finally
                {
                if (stream != null)
                    stream.Close();
                if (reader != null)
                    reader.Close();
                if (rps != null)
                    rps.Close();
                }
            var span = DateTime.Now - sTime;
            LogHelper.Warn("调用接口 " + url + " 结束共计用时: " + (long)span.TotalMilliseconds + "毫秒");
            return resultS ?? "";
            }
        }
    }

namespace MiviBex.Common
    {
    /// <summary>
    /// Lets callers supply equality and hashing as delegates, for example to Distinct, HashSet or
    /// Dictionary. The two must agree: items judged equal must get the same hash, or hash-based
    /// collections treat them as different. To compare on Id, pass (a, b) =&gt; a.Id == b.Id and a
    /// =&gt; a.Id.GetHashCode().
    /// </summary>
    public class LambdaComparer<T> : IEqualityComparer<T>
        {
        private readonly Func<T, T, bool> _lambdaComparer;
        private readonly Func<T, int> _lambdaHash;

        public LambdaComparer(Func<T, T, bool> lambdaComparer, Func<T, int> lambdaHash)
            {
            // Both delegates are checked up front, so a missing one fails at construction instead
            // of at the first comparison.
            if (lambdaComparer == null)
                throw new ArgumentNullException("lambdaComparer");
            if (lambdaHash == null)
                throw new ArgumentNullException("lambdaHash");

            _lambdaComparer = lambdaComparer;
            _lambdaHash = lambdaHash;
            }

        /// <summary>
        /// Null arguments go straight to the delegate, which must handle them itself.
        /// </summary>
        public bool Equals(T x, T y)
            {
            return _lambdaComparer(x, y);
            }

        public int GetHashCode(T obj)
            {
            return _lambdaHash(obj);
            }
        }
    }

namespace MiviBex.Common
    {
    public class PasswordStrategy
        {
        public enum ComplexDegree
            {
            Simple = 1,
            Normal,
            HComplex,
            UComplex
            };

        /// <summary>
        /// Only Simple and Normal are ever returned here; HComplex and UComplex are never produced
        /// by this method.
        /// </summary>
        public static ComplexDegree GetComplexDegree(string password)
            {
            var complexity = ComplexDegree.Simple;
            // Normal requires a first character that is an ASCII letter, then 5 to 17 word
            // characters (letters, digits or underscore, Unicode letters included), 6 to 18 in
            // total, with at least two digits anywhere. "ab12cd" is Normal. "abcdef" (no digits),
            // "1abc23" (starts with a digit) and "ab12c" (too short) stay Simple. A null password
            // makes Regex.IsMatch throw ArgumentNullException.
            if (Regex.IsMatch(password, @"^(?=.*\d.*\d)[a-zA-Z]\w{5,17}$"))
                {
                complexity = ComplexDegree.Normal;
                }
            return complexity;
            }
        }
    }

namespace MiviBex.Common
    {
    public static class RetryUtility
        {
        /// <summary>
        /// Runs action up to numRetries + 1 times and returns the first successful result. After
        /// each failure onFailureAction runs, then the thread sleeps retryTimeout ms if that is
        /// positive. With numRetries = 2, attempts 1 and 2 fail while the check decrements 2→1 and
        /// 1→0. When attempt 3 fails with numRetries at 0, it throws if throwIfFail; otherwise it
        /// sleeps once more, the check 0 &gt; 0 ends the loop, and default(T) is returned.
        /// </summary>
        public static T RetryAction<T>(Func<T> action, int numRetries, int retryTimeout, bool throwIfFail,
                                       Action onFailureAction)
            {
            if (action == null)
                {
                throw new ArgumentNullException("action");
                }

            var result = default(T);

            do
                {
                try
                    {
                    result = action();
                    return result;
                    }
                catch
                    {
                    if (onFailureAction != null)
                        {
                        onFailureAction();
                        }
                    if (numRetries <= 0)
                        {
                        // A bare throw rethrows the original exception with its stack trace
                        // intact.
                        if (throwIfFail) throw;
                        }
                    if (retryTimeout > 0)
                        {
                        Thread.Sleep(retryTimeout);
                        }
                    }
                } while (numRetries-- > 0);

            return result;
            }
        }
    }
