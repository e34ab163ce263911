using System;
using System.Net;
using System.Xml;

/// <summary>
/// Sends a short message through an SMS platform's HTTP address: SendSmsToUrl with {mobile} and {content} and, for
/// each attribute of PlatformInfo (&lt;root account=".." pwd=".."/&gt;), {name} replaced (the content URL-encoded when
/// EncodeUrl); the platform's answer must hold SuccessFlag (any answer when it is empty).
/// </summary>
public class ESSmsHttpSender : ESBaseObj
{
    public string SendSmsToUrl = "";
    public string SuccessFlag = "";
    public bool EncodeUrl;
    public string PlatformInfo = "";

    public override CLDBCommon.DBMSTypes DBMSType2 { get; set; }

    public bool SendOneMsg(string mobile, string content)
    {
        ClearErr();
        try
        {
            string url = SendSmsToUrl.Replace("{mobile}", Uri.EscapeDataString(mobile ?? ""))
                .Replace("{content}", EncodeUrl ? Uri.EscapeDataString(content ?? "") : content);
            if (!string.IsNullOrEmpty(PlatformInfo))
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(PlatformInfo);
                foreach (XmlAttribute a in doc.DocumentElement.Attributes)
                {
                    url = url.Replace("{" + a.Name + "}", Uri.EscapeDataString(a.Value));
                }
            }
            using (WebClient client = new WebClient())
            {
                client.Encoding = System.Text.Encoding.UTF8;
                string answer = client.DownloadString(url);
                if (string.IsNullOrEmpty(SuccessFlag) || answer.Contains(SuccessFlag))
                {
                    return true;
                }
                SetErr(answer);
                return false;
            }
        }
        catch (Exception e)
        {
            SetErr(e.Message);
            return false;
        }
    }
}
