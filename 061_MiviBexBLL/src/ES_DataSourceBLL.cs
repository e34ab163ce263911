/*
 * Declares ES_DataSourceBLL, a public class with no members.
 */
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;
using MiviBex.Biz.Datasource;

namespace MiviBex.BLL
{
    public class ES_DataSourceBLL
    {
      
    }
}
