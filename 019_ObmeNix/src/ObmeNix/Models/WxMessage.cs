/*
 * Plain data holder for one message: sender and recipient names, creation time, message type,
 * agent id, content, message id, event name and event key, plus a key and a URL. Strings start
 * null and the two integers start at 0.
 */
using System.Web;

namespace ObmeNix.Models
{
  public class WxMessage
  {
    string m_FromUserName;
    string m_ToUserName;
    int m_CreateTime = 0;
    string m_MsgType;
    int m_AgentID = 0;
    string m_Content;
    string m_MsgId;
    string m_Event;
    string m_EventKey;
    string m_Key;
    string m_Url;
    /// <summary>
    /// Each property stores and returns its value unchanged, with no checks or conversion.
    /// </summary>
    public string FromUserName
    {
      get { return m_FromUserName; }
      set { m_FromUserName = value; }
    }

    public string ToUserName
    {
      get { return m_ToUserName; }
      set { m_ToUserName = value; }
    }

    public int CreateTime
    {
      get { return m_CreateTime; }
      set { m_CreateTime = value; }
    }

    public string MsgType
    {
      get { return m_MsgType; }
      set { m_MsgType = value; }
    }

    public int AgentID
    {
      get { return m_AgentID; }
      set { m_AgentID = value; }
    }
    public string Content
    {
      get { return m_Content; }
      set { m_Content = value; }
    }

    public string MsgId
    {
      get { return m_MsgId; }
      set { m_MsgId = value; }
    }

    public string Event
    {
      get { return m_Event; }
      set { m_Event = value; }
    }

    public string EventKey
    {
      get { return m_EventKey; }
      set { m_EventKey = value; }
    }

    public string Key
    {
      get { return m_Key; }
      set { m_Key = value; }
    }

    public string Url
    {
      get { return m_Url; }
      set { m_Url = value; }
    }
  }
}
