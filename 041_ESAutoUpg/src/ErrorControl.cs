/*
 * Static helpers that report errors and messages through dialogs. EchoError first rebases the
 * error number. It then shows a short localized prompt when the number is 40208 or the description
 * contains the text of resource 8302; otherwise it opens the frmPub_EchoError dialog. EchoMsg
 * shows a plain message box, and GetErrMsg fills '@' placeholders with arguments.
 */
using System;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using CLDBCommon;


public class ErrorControl
{

    /// <summary>
    /// Numbers strictly between this value and zero are shifted up by it; -2147221503, for example,
    /// becomes 1.
    /// </summary>
    private static readonly int vbObjectError = -2147221504;
    public static bool EchoError( Form parent,int errorNumber, string errDesc = "", string errSource = "")
    {
            int number;

            // Every EchoError call in modMain passes -1, which falls in this range and is
            // displayed as 2147221503.
            if (errorNumber < 0 && errorNumber > vbObjectError)
            {
                number = errorNumber - vbObjectError;
            }
            else
            {
                number = errorNumber;
            }

            if (number == 40208 || CheckConnClose( errDesc))
            {
                // Returns false after this prompt and true after the full dialog; the OK/Cancel
                // choice made here is not passed back.
                MessageBox.Show(ResourceControl.LoadResString(56), "", MessageBoxButtons.OKCancel, MessageBoxIcon.Information);
                return false;
            }
            else
            {

                frmPub_EchoError oForm = new frmPub_EchoError();
                oForm.ShowAndReturn( parent, number, errDesc, errSource);
                return true;
            }

    }

    private static bool CheckConnClose(string errDesc)
    {
        // A plain substring test against localized text, so the match depends on the resource text
        // for the current language.
        return errDesc.IndexOf( ResourceControl.LoadResString(8302))>-1;
    }


    public static void EchoMsg(string msg, bool isExclamation = false, string source = "")
    {
        if (source.Length == 0)
        {
            source = isExclamation ? ResourceControl.LoadResString(15) : ResourceControl.LoadResString(14);
        }

        MessageBox.Show(msg, source, MessageBoxButtons.OK, isExclamation ? MessageBoxIcon.Warning : MessageBoxIcon.Information);
    }
    /// <summary>
    /// Replaces '@' markers from left to right, each with the next argument in square brackets. The
    /// loop stops when the markers run out, so surplus arguments are ignored and unfilled markers
    /// stay: "Copy @ to @" with ("a") gives "Copy [a] to @".
    /// </summary>
    public static string GetErrMsg(string errMsg, params object[] @params)
    {
        string errDesc = errMsg;

        int iParams;
        int i;
        //解析传进来的额外信息

        int iStart;

        if (@params != null)
        {
            iParams = @params.Length;
            for (i = 0; i < iParams; i++)
            {
                iStart = errDesc.IndexOf("@", 0);

                if (iStart < 0)
                {
                    break;
                }
                else
                {
                    errDesc = errDesc.Substring(0, iStart) +
                        "[" + @params[i].ToString() + "]" + errDesc.Substring(iStart + 1);
                }
            }


        }


        return errDesc;
    }
}
