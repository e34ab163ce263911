
/*
 * Holds only an empty modEnum class in this namespace.
 */
namespace EsWeb.Utility.ESWebCore
{
    public class modEnum { }
}
