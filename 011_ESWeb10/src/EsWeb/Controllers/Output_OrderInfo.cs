/*
 * Response shapes that GetOrder fills and serializes: status code and description, order header
 * fields, and one detail entry per product row alongside a parallel list of product names.
 */
using System.Collections;
using System.Collections.Generic;
using System.Web.Mvc;

namespace EsWeb.Controllers
{
    public class Output_OrderInfo
    {
        public string code;
        public string description;

        public string orderNo;
        public string khNo;
        public string khName;
        public string orderdate;
        public List<Output_OrderInfo_Detail> product = new List<Output_OrderInfo_Detail>();
        public ArrayList productNames = new ArrayList();
    }

    public class Output_OrderInfo_Detail
    {
        public string productName;
        public string productNo;
    }
}
