using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;

/// <summary>
/// Calls a Tencent Cloud API (version 3 signing, TC3-HMAC-SHA256) with the account's SecretId and
/// SecretKey: the base of the OCR helpers. Failures come back as text, not as exceptions: a
/// request that fails returns a string holding "ErrorDesc", a picture that can't be read one
/// holding "ImageToBase64".
/// </summary>
public class ESTencentApiBase
{
    /// <summary>The API version of each service the helpers call.</summary>
    private static readonly System.Collections.Generic.Dictionary<string, string> ApiVersions =
        new System.Collections.Generic.Dictionary<string, string> { { "ocr", "2018-11-19" } };

    protected string SecretId;
    protected string SecretKey;

    public ESTencentApiBase(string secretId, string secretKey)
    {
        SecretId = secretId;
        SecretKey = secretKey;
    }

    /// <summary>The file's bytes as base64.</summary>
    public string ImageToBase64(string path)
    {
        try
        {
            return Convert.ToBase64String(File.ReadAllBytes(path));
        }
        catch (Exception ex)
        {
            return "ImageToBase64 Error:" + ex.Message;
        }
    }

    /// <summary>Posts the JSON payload to action of service on host, in region; returns the response body.</summary>
    public string ApiPost(string host, string service, string region, string action, string payload)
    {
        try
        {
            DateTime now = DateTime.UtcNow;
            long timestamp = (long)(now - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds;
            string date = now.ToString("yyyy-MM-dd");
            const string contentType = "application/json; charset=utf-8";

            string canonicalRequest = "POST\n/\n\ncontent-type:" + contentType + "\nhost:" + host + "\n\ncontent-type;host\n" + Sha256Hex(payload);
            string scope = date + "/" + service + "/tc3_request";
            string stringToSign = "TC3-HMAC-SHA256\n" + timestamp + "\n" + scope + "\n" + Sha256Hex(canonicalRequest);
            byte[] key = Hmac(Encoding.UTF8.GetBytes("TC3" + SecretKey), date);
            key = Hmac(key, service);
            key = Hmac(key, "tc3_request");
            string signature = ToHex(Hmac(key, stringToSign));

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create("https://" + host);
            request.Method = "POST";
            request.ContentType = contentType;
            request.Host = host;
            request.Headers["Authorization"] = "TC3-HMAC-SHA256 Credential=" + SecretId + "/" + scope
                + ", SignedHeaders=content-type;host, Signature=" + signature;
            request.Headers["X-TC-Action"] = action;
            request.Headers["X-TC-Timestamp"] = timestamp.ToString();
            request.Headers["X-TC-Version"] = ApiVersions[service];
            request.Headers["X-TC-Region"] = region;
            byte[] body = Encoding.UTF8.GetBytes(payload);
            using (Stream s = request.GetRequestStream())
            {
                s.Write(body, 0, body.Length);
            }
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }
        catch (Exception ex)
        {
            return "{\"ErrorDesc\":" + Newtonsoft.Json.JsonConvert.ToString(ex.Message) + "}";
        }
    }

    private static byte[] Hmac(byte[] key, string msg)
    {
        using (HMACSHA256 h = new HMACSHA256(key))
        {
            return h.ComputeHash(Encoding.UTF8.GetBytes(msg));
        }
    }

    private static string Sha256Hex(string s)
    {
        using (SHA256 sha = SHA256.Create())
        {
            return ToHex(sha.ComputeHash(Encoding.UTF8.GetBytes(s)));
        }
    }

    private static string ToHex(byte[] bytes)
    {
        StringBuilder sb = new StringBuilder();
        foreach (byte b in bytes)
        {
            sb.Append(b.ToString("x2"));
        }
        return sb.ToString();
    }
}
