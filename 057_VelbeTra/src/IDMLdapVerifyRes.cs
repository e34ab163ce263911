/*
 * Simple result of an LDAP verification, with an outcome in Result and a description in Desc.
 */
using System.Net.NetworkInformation;
using System.Runtime.Versioning;
using System.Security;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Serialization;
using Newtonsoft.Json;
using System.Diagnostics.Eventing;
using System.Security.Authentication;
using System.Web.Services.Description;

using CLDBCommon;
using System.DirectoryServices.Protocols;
using System.DirectoryServices;
using System.Security.Cryptography;

public class IDMLdapVerifyRes
{ 
    /// <summary>
    /// Both are plain settable strings that start null; nothing here limits their values.
    /// </summary>
    public string Result { get; set; } 
    public string Desc { get; set; }
}
