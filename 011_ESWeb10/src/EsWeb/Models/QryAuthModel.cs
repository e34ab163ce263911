/*
 * Same shape as AuthModel's authorization entry, plus Prt and Export flags, but it does not
 * inherit from AuthModel.
 */
using System.Web;

namespace EsWeb.Models
{
    public class QryAuthModel
    {
        public int AuthBy { get; set; }
        public int Id { get; set; }
        public string Name { get; set; }
        public string DeptIds { get; set; }
        public string DeptNames { get; set; }
        public bool Prt { get; set; }
        public bool Export { get; set; }
    }
}
