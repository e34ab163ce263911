/*
 * Extends CESType_Session with a session id, client IP, an auth token and its expiry time, and a
 * connection state.
 */
using System;

namespace MiviBex.Model
{
    public class ES_SesLogModel : CESType_Session
    {       
        public string SesId { get; set; }
        public string Ip { get; set; }
        public Guid AuthToken { get; set; }
        public DateTime AuthTokenExpire { get; set; }        
        public CESTypeConnState Conn { get; set; }
    }
}
