/*
 * Carries one sync request or reply between the server and a client: the operation, database,
 * sub-server identity, error text and the connection details of a distribution server. ToXml
 * writes it as a "BusinessMessage" element with a nested "DistServer" child, and FromXml reads
 * that same shape back into the fields. One XmlDocument field serves both methods, as the element
 * factory for writing and as the parse target for reading.
 */
using System;
using System.Xml;

public class DistServer
{
    public DistServer()
    {
    }
    public string DistServerName {get;set;}
    public string DistServerIp {get;set;}
    public int DistServerPort {get;set;}
    public string WinLogin {get;set;}
    public string WinPwd {get;set;}
    public string RootPath {get;set;}

}
    public class SyncMsg
    {
        /// <summary>
        /// Joins the client IP and port with a single backslash, so port 8080 gives the IP followed
        /// by "\8080".
        /// </summary>
        public string Addr()
        {
            return ClientIp + "\\" + ClientPort;
        }


        public string Db;
        public string ClientIp;
        public int ClientPort;
        public CESEnum_Syncop Op;
        public string SubServerName;
        public string SubServerNo;
        public string Err;
        /// <summary>
        /// Created up front so ToXml can read its properties on a freshly constructed message
        /// without a null check.
        /// </summary>
        public DistServer DistServer=new DistServer();

        /// <summary>
        /// Shared by both methods; each FromXml call's LoadXml replaces whatever the document held
        /// before.
        /// </summary>
        private XmlDocument m_oXml = new XmlDocument();
        public string ToXml()
        {
            try
            {
                // The element is created by the document but never appended to it, so repeated
                // ToXml calls do not pile up nodes in m_oXml.
                XmlElement oEl = m_oXml.CreateElement("BusinessMessage");
                // Written as the enum's integer value, which FromXml casts back to CESEnum_Syncop.
                oEl.SetAttribute("Op", ((int)Op).ToString());
                oEl.SetAttribute("Db", Db);
                oEl.SetAttribute("SubServerName", SubServerName);
                oEl.SetAttribute("SubServerNo", SubServerNo);
                oEl.SetAttribute("Err", Err);
                
                XmlElement oDSEl = m_oXml.CreateElement("DistServer");
                oDSEl.SetAttribute("DistServerName", DistServer.DistServerName);
                oDSEl.SetAttribute("DistServerIp", DistServer.DistServerIp);
                oDSEl.SetAttribute("DistServerPort", DistServer.DistServerPort.ToString());
                oDSEl.SetAttribute("WinLogin", DistServer.WinLogin);
                oDSEl.SetAttribute("WinPwd", DistServer.WinPwd);
                oDSEl.SetAttribute("RootPath", DistServer.RootPath);
                oEl.AppendChild(oDSEl);

                return oEl.OuterXml;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public bool FromXml(string s)
        {
            try
            {
                if (string.IsNullOrEmpty(s))
                {
                    return false;
                }
                else
                {
                    try
                    {
                        // A null resolver stops LoadXml from fetching external resources that the
                        // input text refers to.
                        m_oXml.XmlResolver = null;
                        m_oXml.LoadXml(s);
                    }
                    catch (Exception ex)
                    {
                        throw ex;
                    }

                    XmlElement oEl = m_oXml.DocumentElement;

                    // A new instance keeps values from an earlier parse from surviving when this
                    // message lacks them.
                    DistServer = new DistServer();
                    XmlElement oDsEl = (XmlElement)oEl.SelectSingleNode("DistServer");
                    // The default of 0 is passed for a missing Op attribute and then cast to the
                    // enum.
                    Op = (CESEnum_Syncop)Pubfunc.getNodeAttr(oEl, "Op", 0);
                    Db = Pubfunc.getNodeAttr(oEl, "Db", "");
                    SubServerName = Pubfunc.getNodeAttr(oEl, "SubServerName", "");
                    SubServerNo = Pubfunc.getNodeAttr(oEl, "SubServerNo","");
                    Err = Pubfunc.getNodeAttr(oEl, "Err","");
                    DistServer.DistServerName = Pubfunc.getNodeAttr(oDsEl, "DistServerName", "");
                    DistServer.DistServerIp = Pubfunc.getNodeAttr(oDsEl, "DistServerIp","");
                    DistServer.DistServerPort = Pubfunc.getNodeAttr(oDsEl, "DistServerPort", 0);
                    DistServer.WinLogin = Pubfunc.getNodeAttr(oDsEl, "WinLogin", "");
                    DistServer.WinPwd = Pubfunc.getNodeAttr(oDsEl, "WinPwd", "");
                    DistServer.RootPath = Pubfunc.getNodeAttr(oDsEl, "RootPath","");

                    return true;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
