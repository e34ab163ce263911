/*
 * OrderState response: code "0" with a confirmation, or "-1" with the exception message.
 */
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    public class Output_OrderState
    {
        public string code;
        public string description;

    }
}
