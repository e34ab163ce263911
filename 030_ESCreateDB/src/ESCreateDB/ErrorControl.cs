/*
 * Shows installer error and message boxes and builds message text with placeholders. EchoError
 * first turns VB-style error numbers into a plain code. A lost server connection gets a short
 * notice; every other error goes to the frmPub_EchoError dialog. The return value tells the caller
 * which of those two paths was taken. EchoMsg shows a plain OK box, and GetErrMsg fills each "@"
 * placeholder in turn with a bracketed argument.
 */
using System;
using System.Windows.Forms;
using ESBasic;
//---------------------------------------------
// C                                  版本[6.0.2]
// V ErrorControl
// D [模块/类型]功能函数
//
// U 12:52 2017/4/11 

//--------------------------------------------- 
namespace  ESCreateDB
{

    public class ErrorControl
    {
        static readonly int vbObjectError = -2147221504;//VB中Err.Raise 建立 的自定义错误用此常数

        /// <summary>
        /// 返回true则退出当前程序
        /// </summary>
        /// <param name="parent"></param>
        /// <param name="errorNumber"></param>
        /// <param name="errDesc"></param>
        /// <param name="errSource"></param>
        /// <returns></returns>
        public static bool EchoError(System.Windows.Forms.Form parent, int errorNumber, string errDesc = "", string errSource = "")
        {
            //来源于VB的Err.Number属性是一个可选的数字值；如果为常数，则必须为长整型数表达式
            int nErr;
            // Numbers between vbObjectError and zero are rebased to the user-defined code by
            // subtracting the constant. For example, vbObjectError + 513 becomes 513, and -1
            // becomes 2147221503. Zero, positive numbers and values at or below the constant pass
            // through unchanged.
            if (errorNumber < 0 && errorNumber > vbObjectError)
            {
                nErr = errorNumber - vbObjectError;
            }
            else
            {
                nErr = errorNumber;
            }


            // A connection failure is recognised either by the rebased code 40208 or by the
            // resource text found in the description.
            if (nErr == 40208 || CheckConnClose(errDesc))//连接会话不存在；连接会话不存在(服务器可能宕机) 2007-7-5
            {
                // A connection failure shows only an OK/Cancel notice, whose button choice is not
                // read, and the method returns false.
                MessageBox.Show(ResourceControl.LoadResString(56, "服务器连接异常。\r\n\r\n请退出当前软件后重试，并请客户端和服务器网络正常连接。"), "", MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
                return false;
            }
            else
            {
                // Every other error opens the error dialog with the rebased number, and the method
                // returns true.
                frmPub_EchoError frm = new frmPub_EchoError();
                frm.ShowAndReturn(parent, nErr, errDesc, errSource);
                return true;
                
            }
        }

        /// <summary>
        /// 检查连接是否关闭
        /// </summary>
        /// <param name="errDesc"></param>
        /// <returns></returns>
        private static bool CheckConnClose(string errDesc)
        {
            // The check matches when resource text 8302 appears anywhere in the description; a
            // null description throws here.
            return errDesc.IndexOf(ResourceControl.LoadResString(8302)) > -1;
        }


        /// <summary>
        /// 显示并返回指定消息//主要用于返回用户是否确认某个操作
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="isExclamation"></param>
        /// <param name="source"></param>
        public static void EchoMsg(string msg, bool isExclamation = false, string source = "")
        {
            if (source.Length == 0)
            {
                // With no caption given, the title comes from resource 15 for warnings or resource
                // 14 for information.
                source = isExclamation ? ResourceControl.LoadResString(15) : ResourceControl.LoadResString(14);
            }
            MessageBox.Show(msg, source, MessageBoxButtons.OK, isExclamation ? MessageBoxIcon.Exclamation : MessageBoxIcon.Information);

        }

        /// <summary>
        /// 获取出错信息文本
        /// </summary>
        /// <param name="errMsg">出错信息文本，含数个要被替换的字符串变量"@"，"@"前后必须留一空格</param>
        /// <param name="">数个可变的参数变量</param>
        /// <returns></returns>
        public static string GetErrMsg(string errMsg, params object[] @params)
        {
            int i, iCount;
            string slbuf = errMsg;

            if (@params != null)
            {
                iCount = @params.Length;
                for (i = 0; i < iCount; i++)
                {
                    // Each argument replaces the next remaining "@". For example, "took @ min @
                    // sec" with 1 and 5 becomes "took [1] min [5] sec". The loop stops early when
                    // no "@" is left or one sits at index 0, and a null argument list returns the
                    // text unchanged.
                    int p = slbuf.IndexOf("@", 0);
                    if (p > 0)
                        slbuf = slbuf.Substring(0, p) + "[" + @params[i].ToString() + "]" + slbuf.Substring(p + 1);
                    else
                        break;
                }
            }

            return slbuf;
        }

      
    }

}
