/*
 * Declares an internal class that has no members.
 */
namespace EsWeb.Utility.ESWebCore
{
    internal class XlOperator
    {
    }
}
