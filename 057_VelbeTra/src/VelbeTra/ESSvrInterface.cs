/*
 * Exposes this server class to COM under a fixed GUID; subclasses share the protected error field.
 */
using System.Runtime.InteropServices;

namespace VelbeTra
{
    /// <summary>
    /// 服务器COM接口
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("0490E147-F2D2-4909-A4B8-3533D2F264D0")]
    [ComVisible(true)]
    public class ESSvrInterface
    {
        protected CESError m_err;
    }
}
