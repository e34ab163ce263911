/*
 * Shows error and message boxes and formats message text for the upgrade tool. EchoError
 * normalizes the error number, then either shows a short connection-lost box or opens
 * frmPub_EchoError modally with the number, description and source. EchoMsg shows a plain OK box,
 * and GetErrMsg fills '@' placeholders in order.
 */
using System;
using System.Windows.Forms;

namespace ESPackDB
{
    public class ErrorControl
    {
        private static readonly int vbObjectError = -2147221504;

        /// <summary>
        /// 显示错误信息的对话框
        /// </summary>
        /// <param name="parent">父窗体</param>
        /// <param name="errorNumber">错误代码</param>
        /// <param name="errDesc">错误信息</param>
        /// <returns>true:显示 false:不显示</returns>
        public static bool EchoError(Form parent, int errorNumber, string errDesc = "", string errSource = "")
        {
            int err_num;
            // Codes strictly between vbObjectError and zero are rebased by subtracting it, so
            // vbObjectError + 5 becomes 5. Zero, positive codes and anything at or below
            // vbObjectError pass through unchanged, so -1 stays -1.
            if (errorNumber < 0 && errorNumber > vbObjectError)
            {
                err_num = errorNumber - vbObjectError;
            }
            else
            {
                err_num = errorNumber;
            }

            // This path returns false without opening the detail dialog, and the button pressed in
            // this box is not read.
            if (err_num == 40208 || CheckConnClose(errDesc))   //连接关闭,失去连接
            {
                MessageBox.Show(ResourceControl.LoadResString(56, ""), "", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk);
                return false;
            }
            else
            {
                frmPub_EchoError myDialog = new frmPub_EchoError();

                myDialog.ShowAndReturn(parent, err_num, errDesc, errSource);

                return true;
            }
        }

        /// <summary>
        /// Detects a lost connection by looking for resource string 8302 inside the description.
        /// errDesc must be non-null, since IndexOf is called on it.
        /// </summary>
        private static bool CheckConnClose(string errDesc)
        {
            return (errDesc.IndexOf(ResourceControl.LoadResString(8302, "")) > -1);
        }

        /// <summary>
        /// 错误信息回显
        /// </summary>
        /// <param name="msg">错误信息</param>
        /// <param name="isExclamation">不进行处理的消息框显示</param>
        /// <param name="source">回显标题</param>
        public static void EchoMsg(string msg, bool isExclamation = false, string source = "")
        {
            // An empty source picks a default title: resource 15 for warnings, resource 14
            // otherwise.
            if (source.Length == 0)
            {
                source = isExclamation ? ResourceControl.LoadResString(15, "")
                            : ResourceControl.LoadResString(14, "");
            }

            MessageBox.Show(msg, source, MessageBoxButtons.OK, isExclamation ? MessageBoxIcon.Warning : MessageBoxIcon.Information);
        }

        /// <summary>
        /// 根据参数个数 格式化显示信息(对应'@'号)
        /// </summary>
        /// <param name="errMsg">错误信息</param>
        /// <param name="params"></param>
        /// <returns></returns>
        public static string GetErrMsg(string errMsg, params object[] @params)
        {
            string tempStr = errMsg;

            if (@params != null)
            {
                for (int i = 0, len = @params.Length; i < len; i++)
                {
                    int idx = tempStr.IndexOf("@", 0);
                    // Each parameter replaces the next remaining '@' with its text in brackets, so
                    // ("Upgrade @ db", "ESSystem") gives "Upgrade [ESSystem] db". The loop stops
                    // once no '@' is found or the first one sits at index 0. Extra parameters are
                    // ignored and extra '@' are kept.
                    if (idx <= 0)
                    {
                        break;
                    }
                    tempStr = tempStr.Substring(0, idx) + "[" + @params[i].ToString() + "]" + tempStr.Substring(idx + 1);
                }
            }
            return tempStr;
        }
    }
}
