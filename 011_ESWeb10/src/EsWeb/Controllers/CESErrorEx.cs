/*
 * Extends the shared error object with a free-text hint: SetErrorWithHint fills the base error
 * fields through SetError, then stores the hint.
 */
using ESBasic;

namespace EsWeb.Controllers
{
    public class CESErrorEx : CESError
    {
        public string Hint { get; set; }

        public void SetErrorWithHint(int errCode, string errMsg, string hint, string source = "", CESEnum_ErrType errType = CESEnum_ErrType.Customed)
        {
            base.SetError(errCode, errMsg, source, errType);
            this.Hint = hint;
        }
    }
}
