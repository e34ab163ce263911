/*
 * Holds one authorization entry: an AuthBy code, an id, a name, and department ids and names as
 * strings.
 */
using System.Web;

namespace EsWeb.Models
{
    public class AuthModel
    {
        public int AuthBy { get; set; }
        public int Id { get; set; }
        public string Name { get; set; }
        public string DeptIds { get; set; }
        public string DeptNames { get; set; }
    }
}
