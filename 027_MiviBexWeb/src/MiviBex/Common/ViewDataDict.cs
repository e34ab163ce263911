/*
 * Plain subclass of ViewDataDictionary, used for collection-initialized view data.
 */
using System.Web.Mvc;

namespace MiviBex.Common
{
    public class ViewDataDict : ViewDataDictionary
    {

    }
}
