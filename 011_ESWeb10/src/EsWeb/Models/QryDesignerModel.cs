/*
 * Checkable entry with a string Id and a Name, the same shape as DesignerModel.
 */
using System.Web;

namespace EsWeb.Models
{
    public class QryDesignerModel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public bool Checked { get; set; }
    }
}
