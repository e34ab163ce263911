using MiviBex.DAL;
using MiviBex.Model;
using System.Net.Http;
using System.Net.Http.Headers;

namespace MiviBex.BLL
{
    //
    // Geo Match
    // 计算省市区
    //
    public class ES_BITableGeoMatchBLL
    {
      
    }
}
