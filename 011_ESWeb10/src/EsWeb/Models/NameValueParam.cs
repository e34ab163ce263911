/*
 * Generic pair holding a Name of type T1 and a Value of type T2; the parameterless constructor
 * leaves both at their defaults.
 */
using System.Web;

namespace EsWeb.Models
{
    public class NameValueParam<T1,T2>
    {
        public NameValueParam()
        {

        }
        public NameValueParam(T1 name,T2 value)
        {
            this.Name = name;
            this.Value = value;
        }
        public T1 Name { get; set; }
        public T2 Value { get; set; }
    }
}
