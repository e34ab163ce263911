/*
 * Turns a UserInfo and MsgInfo pair into an XML string and rebuilds them from one. ToXml builds a
 * root element with a UserInfo child and a MsgInfo child, each holding attributes, plus a Body
 * element inside MsgInfo. FromXml reads the same shape back and replaces both objects. Enum fields
 * are stored as their integer values, and both methods share one XmlDocument.
 */
using System;
using System.Xml;


public class cMsgInfoNew
{
    public UserInfo UserInfo = new UserInfo();
    public MsgInfo MsgInfo = new MsgInfo();

    /// <summary>
    /// Serves as the element factory for ToXml and as the parse target for FromXml, which reloads
    /// it on each call; ToXml never attaches its elements to this document.
    /// </summary>
    private XmlDocument m_oXml = new XmlDocument();

    public string ToXml()
    {
        try
        {
            var root = m_oXml.CreateElement("root");

            var ui = m_oXml.CreateElement("UserInfo");
            
            ui.SetAttribute("SessionId", this.UserInfo.SessionId);
            ui.SetAttribute("Uid", this.UserInfo.Uid);
            ui.SetAttribute("Server", this.UserInfo.Server);
            ui.SetAttribute("Db", this.UserInfo.Db);
            ui.SetAttribute("UserLogin", this.UserInfo.UserLogin);
            ui.SetAttribute("UserName", this.UserInfo.UserName);
            // Written as lowercase true or false, which is the only spelling FromXml reads as
            // true.
            ui.SetAttribute("IsIm", this.UserInfo.IsIm  ? "true" : "false");
            ui.SetAttribute("ToJid", this.UserInfo.ToJid);
            root.AppendChild(ui);

            
            var msg = m_oXml.CreateElement("MsgInfo");
            // Stored as the underlying integer, so an ESop of 3 becomes the text 3 and is cast
            // back in FromXml.
            msg.SetAttribute("ESop", ((int)this.MsgInfo.ESop).ToString());
            msg.SetAttribute("StopSesIds", this.MsgInfo.StopSesIds);
            msg.SetAttribute("SourceType", ((int)this.MsgInfo.SourceType).ToString());
            msg.SetAttribute("SourceId", this.MsgInfo.SourceId);
            msg.SetAttribute("FromDisp", this.MsgInfo.FromDisp);

            XmlElement xmlBody = m_oXml.CreateElement("Body");
            // InnerText escapes markup characters, so a body that contains < or & comes back as
            // the same text.
            xmlBody.InnerText = this.MsgInfo.Body;

            msg.AppendChild(xmlBody);

            root.AppendChild(msg);

            return root.OuterXml;
        }
        catch (System.Exception ex)
        {
            throw ex;
        }
    }
    public bool FromXml(string s)
    {
        try
        {
            // Null or empty input is the only case that returns false; any other failure throws.
            if (string.IsNullOrEmpty(s))
            {
                return false;
            }
            try
            {
                m_oXml.LoadXml(s);
            }
            catch (System.Exception ex)
            {
                throw ex;
            }

            XmlElement xmlRoot = m_oXml.DocumentElement;

            XmlElement xmlEntry;

            // Looks for a direct child of the root named UserInfo; if there is none, the cast
            // gives null and the HasAttribute call below throws.
            xmlEntry = (XmlElement)xmlRoot.SelectSingleNode("UserInfo");
            XmlElement userInfo = xmlEntry;

            // Fresh objects mean that an attribute missing from the input leaves its field at the
            // default (ClientPort 0, IsIm false, ESop 0) and does not keep a value from an earlier
            // call.
            this.UserInfo = new UserInfo();
            this.MsgInfo = new MsgInfo();
            if (userInfo.HasAttribute("SessionId"))
            {
                this.UserInfo.SessionId = userInfo.GetAttribute("SessionId");
            }

            if (userInfo.HasAttribute("Uid"))
            {
                this.UserInfo.Uid = userInfo.GetAttribute("Uid");
            }

            if (userInfo.HasAttribute("Server"))
            {
                this.UserInfo.Server = userInfo.GetAttribute("Server");
            }

            if (userInfo.HasAttribute("Db"))
            {
                this.UserInfo.Db = userInfo.GetAttribute("Db");
            }

            if (userInfo.HasAttribute("ClientIp"))
            {
                this.UserInfo.ClientIp = userInfo.GetAttribute("ClientIp");
            }

            if (userInfo.HasAttribute("ClientPort"))
            {
                // int.Parse throws on a port that is not numeric, and the exception leaves
                // FromXml.
                this.UserInfo.ClientPort = int.Parse(userInfo.GetAttribute("ClientPort"));
            }

            if (userInfo.HasAttribute("UserLogin"))
            {
                this.UserInfo.UserLogin = userInfo.GetAttribute("UserLogin");
            }

            if (userInfo.HasAttribute("UserName"))
            {
                this.UserInfo.UserName = userInfo.GetAttribute("UserName");
            }

            if (userInfo.HasAttribute("IsIm"))
            {
                // The match is exact and case-sensitive, so True or 1 gives false.
                this.UserInfo.IsIm = userInfo.GetAttribute("IsIm") == "true" ? true : false;
            }

            if (userInfo.HasAttribute("ToJid"))
            {
                this.UserInfo.ToJid = userInfo.GetAttribute("ToJid");
            }

            xmlEntry = (XmlElement)xmlRoot.SelectSingleNode("MsgInfo");
            XmlElement msgInfo = xmlEntry;
            if (msgInfo.HasAttribute("ESop"))
            {
                // Any integer is accepted and cast, even one that has no named enum member.
                this.MsgInfo.ESop = (CESEnum_IMesop)int.Parse(msgInfo.GetAttribute("ESop"));
            }

            if (msgInfo.HasAttribute("StopSesIds"))
            {
                this.MsgInfo.StopSesIds = msgInfo.GetAttribute("StopSesIds");
            }

            if (msgInfo.HasAttribute("SourceType"))
            {
                this.MsgInfo.SourceType = (CESEnum_ImQSourceType)int.Parse(msgInfo.GetAttribute("SourceType"));
            }

            if (msgInfo.HasAttribute("SourceId"))
            {
                this.MsgInfo.SourceId = msgInfo.GetAttribute("SourceId");
            }

            if (msgInfo.HasAttribute("FromDisp"))
            {
                this.MsgInfo.FromDisp = msgInfo.GetAttribute("FromDisp");
            }

            // Body is optional; without it MsgInfo.Body stays null.
            XmlNode xnEntry = msgInfo.SelectSingleNode("Body");
            if (xnEntry != null)
            {
                this.MsgInfo.Body = xnEntry.InnerText;
            }
        }
        catch (System.Exception ex)
        {
            throw ex;
        }
        return true;
    }
}
