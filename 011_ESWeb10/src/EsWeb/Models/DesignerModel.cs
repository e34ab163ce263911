/*
 * One checkable entry with a string Id and a display Name.
 */
using System.Web;

namespace EsWeb.Models
{
    public class DesignerModel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public bool Checked { get; set; }
    }
}
