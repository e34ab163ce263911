using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Text;

/// <summary>
/// Base of the OCR helpers, which call a cloud API with the account's SecretId and SecretKey. The cloud server
/// can't be had here: every request goes to the host of the setting TencentCloudApiHost (appSettings; this
/// machine when unset), where nothing answers, so the helpers get their error text. Failures come back as
/// text, not as exceptions: a request that fails returns a string holding "ErrorDesc", a picture that can't
/// be read one holding "ImageToBase64".
/// </summary>
public class ESTencentApiBase
{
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

    /// <summary>Posts the JSON payload for action of service (host names the cloud's own server) in region; returns the response body.</summary>
    public string ApiPost(string host, string service, string region, string action, string payload)
    {
        try
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create("http://" + (ConfigurationManager.AppSettings["TencentCloudApiHost"] ?? "localhost") + "/" + service);
            request.Method = "POST";
            request.ContentType = "application/json; charset=utf-8";
            request.Headers["X-TC-Action"] = action;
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
}
