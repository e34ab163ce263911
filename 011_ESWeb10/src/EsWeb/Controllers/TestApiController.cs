/*
 * Three test endpoints on a sample database connection opened before login. OrderState updates an
 * order's state from a JSON body, GetOrder reads one order header plus its detail rows, and
 * TestReq echoes request headers and the client address. The database endpoints format escaped
 * values into N'...' SQL literals, map any exception to code "-1" with its message, close the
 * connection in finally, and return the response serialized as a JSON string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Mvc;
using System.Web.Http;
using System.Text;
using System.Web;
using Newtonsoft.Json;

using CLDBCommon;
using EsWeb.Utility;


namespace EsWeb.Controllers
{
    public class TestApiController : BaseApiController
    {
        /// <summary>
        /// Doubles each single quote so the value stays inside the surrounding N'...' literal, e.g.
        /// a'b becomes a''b; null stays null, and string.Format then inserts nothing.
        /// </summary>
        private static string SqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        [System.Web.Mvc.HttpPost]
        public string OrderState()
        {
            Input_OrderState req = null;
            Output_OrderState res = new Output_OrderState();
            string body = "";
            string str;
            CESTypeConnState s = new CESTypeConnState();
            try
            {
                body = Request.GetBody();
                req = JsonConvert.DeserializeObject<Input_OrderState>(body);
                // An empty or JSON-null body deserializes to null, so it is turned into an error
                // here before any SQL is built.
                if (req == null)
                    throw new Exception("请求报文解析失败");

                string sSql = string.Format("update [订单_主表] set [状态] = N'{0}' where [订单编号] = N'{1}'",SqlLiteral(req.state),SqlLiteral(req.orderNo));

                // The connection is opened only after parsing succeeds, so a parse failure reaches
                // finally with the initial state object.
                s = GetConnBeforeLogin("", 0, "ESSample");
                IDBAccessor dba = DBHelper.CreateDba(s, "");
                dba.ExecSql(ref sSql);
                dba.CommitTrans();
                 
                res.code = "0";
                res.description = string.Format("订单 {0} 的状态已修改为 {1}。", req.orderNo, req.state);
            }
            catch (Exception ex)
            {
                res.code = "-1";
                res.description = ex.Message;
            }
            finally
            {
                // Close errors are swallowed so they cannot replace the response already set in
                // try or catch.
                try
                {
                    CloseConnBeforeLogin(s);
                }
                catch
                { }

            }

            str = JsonConvert.SerializeObject(res);
            return str;
        }


        [System.Web.Mvc.HttpGet]
        [System.Web.Mvc.AllowAnonymous]
        public string GetOrder()
        {
            Output_OrderInfo res = new Output_OrderInfo();
            string str;
            CESTypeConnState s = new CESTypeConnState();
            try
            {
                string orderNo = Request["orderNo"];
                string p1 = Request["p1"];
                // Success values are set first; any later throw, including the not-found case,
                // overwrites them in catch.
                res.code = "0";
                res.description = "获取成功。";

                string sSql = string.Format("select 订单编号,客户名称,客户编号,状态 from [订单_主表] where [订单编号] = N'{0}'",SqlLiteral(orderNo));
                s = GetConnBeforeLogin("", 0, "ESSample");
                IDBAccessor dba = DBHelper.CreateDba(s, "");
                IESRecordset rs = dba.ExecQuery(sSql);
                if (rs.eof)
                {
                    throw new Exception("未找到订单");
                }

                // Only the first matching header row is read, and the using disposes that
                // recordset before the detail query reuses rs.
                using (IESRecordset rs_order = rs)
                {
                    res.orderNo         = rs.get_fieldsText("订单编号", "");
                    res.khName          = rs.get_fieldsText("客户名称", "");
                    res.khNo            = rs.get_fieldsText("客户编号", "");
                    res.orderdate       = rs.get_fieldsText("状态", "").ToString();
                }

                sSql = string.Format("select 产品名称,产品编码 from [订单_明细] where [订单号] = N'{0}'", SqlLiteral(orderNo));
                // An order with no detail rows still returns code "0" with empty product lists.
                rs = dba.ExecQuery(sSql);
      
                using (IESRecordset rs_product = rs)
                {
                    while (!rs.eof)
                    {
                        Output_OrderInfo_Detail item = new Output_OrderInfo_Detail();
                         item.productName = rs.get_fieldsText("产品名称", "");
                         item.productNo = rs.get_fieldsText("产品编码", "");
                         res.product.Add(item);
                         // Each row adds to both lists, so product and productNames keep the same
                         // length and order.
                         res.productNames.Add(rs.get_fieldsText("产品名称",""));


                        rs.MoveNext();
                    }
                }




            }
            catch (Exception ex)
            {
                res.code = "-1";
                res.description = ex.Message;
            }
            finally
            {
                try
                {
                    CloseConnBeforeLogin(s);
                }
                catch
                { }

            }

            str = JsonConvert.SerializeObject(res);
            return str;
        }

        [System.Web.Mvc.AllowAnonymous]
        [System.Web.Mvc.HttpGet]
        public ApiResult TestReq()
        {
            Dictionary<String, String> hu = new Dictionary<string, string>();
            StringBuilder sb = new StringBuilder();


            foreach (String str in Request.Headers.Keys)
            {
                // The indexer already joins repeated header values with commas; a one-element Join
                // leaves that string unchanged.
                hu.Add(str, String.Join(",", new string[] { Request.Headers[str] }));
            }

            // Returns the header map with the client's address and host name.
            return Api(new { h = hu, user = Request.UserHostAddress, xx = Request.UserHostName });
        }
    }
}
