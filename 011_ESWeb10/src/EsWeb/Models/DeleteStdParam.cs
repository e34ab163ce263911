/*
 * Names an item to delete by its integer Id and its CESEnum_StdType.
 */
using System;
using System.Web;

namespace EsWeb.Models
{
    public class DeleteStdParam
    {
        public int Id { get; set; }
        public CESEnum_StdType Type { get; set; }
    }
}
