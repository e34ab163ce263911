/*
 * Holds one client session's identity and connection fields and derives the string keys used to
 * identify the user and the session.
 */
using System;

public class UserInfo
{
    public string	SessionId;
    public string	Uid;
    public string	Server;
    public string	Db;
    public string	ClientIp;
    public int	ClientPort =0 ;
    public string	UserLogin;
    public string	UserName;
    public bool IsIm = false;
    public string ToJid;
    public string Addr()
    {
        return ClientIp + ":" + ClientPort;
    }
    /// <summary>
    /// Concatenates the fields as they are, so Uid u1, Server s, Db d, SessionId 9, ClientIp h and
    /// port 80 give u1@s/d.9.h:80.
    /// </summary>
    public string Jid()
    {
        return (Uid + "@" + Server + "/"  + Db + "." + SessionId + "." + ClientIp + ":" + ClientPort);
    }
    /// <summary>
    /// Lower-cases the whole key, so Uid Ab with Db X gives ab.x and keys compare without regard to
    /// case.
    /// </summary>
    public string UserKey()
    {
        return (Uid + "." + Db).ToLower();
    }
    public UserInfo( )
    {
    }
    public UserInfo(string  sessionId, 
	    string  uid, 
	    string 	server,
	    string	db,
	    string	clientIp,
	    int	    clientPort,
	    string	userLogin,
	    string	userName,
	    bool isIm )
    {
	    this.SessionId= sessionId;
	    this.Uid = uid;
	    this.Server = server;
	    this.Db = db;
	    this.ClientIp = clientIp;
	    this.ClientPort = clientPort;
	    this.UserLogin = userLogin;
	    this.UserName = userName;
        this.IsIm = isIm;
    }

}
