/*
 * Request model read from the OrderState JSON body: order number and target state.
 */
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    public class Input_OrderState
    {
        public string orderNo;
        public string state;
    }
}
