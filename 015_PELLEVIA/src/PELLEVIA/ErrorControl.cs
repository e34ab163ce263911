/*
 * Shows errors and notices to the user, either in message boxes or in an error form, and builds
 * error texts from templates. EchoError first maps the error number against OBJECT_ERROR. For
 * error 40208, or a description that contains a resource text, it shows a resource-text box and
 * returns false. Otherwise it opens frmPub_EchoError and returns true.
 */
using System;
using System.Windows.Forms;

namespace PELLEVIA
{
    public class ErrorControl
    {
        /// <summary>
        /// Lower bound for the shift in EchoError: numbers strictly between this value and zero are
        /// shifted up by it.
        /// </summary>
        private static readonly int OBJECT_ERROR = -2147221504;

        public static bool EchoError(Form parent, int errorNumber, string errDesc = "", string errSource = "")
        {
            #region Please Do Not Modify
            // With no source given, the parent form's Name is used; with a null parent, the source
            // stays as passed.
            if (parent != null && string.IsNullOrEmpty(errSource))
                errSource = parent.Name;

            int m_iError;

            // Example: errorNumber = OBJECT_ERROR + 40208 gives m_iError 40208, which takes the
            // first branch below; positive numbers and those at or below OBJECT_ERROR pass through
            // unchanged.
            if (errorNumber < 0 && errorNumber > OBJECT_ERROR)
                m_iError = errorNumber - OBJECT_ERROR;
            else
                m_iError = errorNumber;

            if (m_iError == 40208 || IsInvalidErrorSource(errDesc))
            {
                MessageBox.Show(ResourceControl.LoadResString(56, ""), "", MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
                return false;
            }
            else
            {
                frmPub_EchoError frm = new frmPub_EchoError();
                frm.ShowAndReturn(parent, m_iError, errDesc, errSource);
                return true;
            }
            #endregion
        }
        #region 错误描述判断
        /// <summary>
        /// 错误信息是否包含指定的资源文本
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        private static bool IsInvalidErrorSource(string val)
        {
            // True when the description contains resource text 8302 anywhere in it, so EchoError
            // shows the short box instead of the error form.
            return val.IndexOf(ResourceControl.LoadResString(8302, "")) > -1;
        }
        #endregion
        #region 消息
        public static void EchoMsg(string msg, bool isExclamation = false, string source = "")
        {
            // An empty source picks one of two resource captions, chosen by isExclamation, which
            // also picks the icon.
            if (source.Length == 0)
            {
                source = isExclamation
                    ? ResourceControl.LoadResString(15, "")
                    : ResourceControl.LoadResString(14, "");
            }

            MessageBox.Show(msg, source, MessageBoxButtons.OK, isExclamation ? MessageBoxIcon.Exclamation : MessageBoxIcon.Information);
        }
        #endregion
        #region 取错误信息
        /// <summary>
        /// 将错误信息中的%%占位符替换为传入的参数，返回替换后的字符串
        /// </summary>
        /// <param name="errMsg"></param>
        /// <param name="params"></param>
        /// <returns></returns>
        public static string GetErrMsg(string errMsg, params object[] @params)
        {
            int i; int iCount;
            string sTrace = errMsg;
            if (@params != null)
            {
                iCount = @params.Length;
                // Parameters are applied in order, each replacing the first %% still found,
                // wrapped in square brackets; the loop stops once no %% remains, so extra
                // parameters are ignored.
                for (i = 0; i < iCount; i++)
                {
                    int iStart = sTrace.IndexOf("%%", 0);
                    if (iStart < 0) break;


                    sTrace = sTrace.Substring(0,iStart) + "[" + @params[i].ToString() + "]" + sTrace.Substring(iStart + 1);
                }
            }

            return sTrace;
        }
        #endregion
    }
}
