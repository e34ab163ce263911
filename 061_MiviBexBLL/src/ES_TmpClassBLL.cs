/*
 * Declares ES_TmpClassBLL, a public class with no members.
 */
using CLDBCommon;
using MiviBex.Model;
using MiviBex.DAL;
using MiviBex.Common;
using ESCore3;
using Newtonsoft.Json;
namespace MiviBex.BLL
{
    public class ES_TmpClassBLL
    {

    }
}
